Imports System.IO

''' <summary>
''' The jobs that call coredll, run through the stand-in stubs/coredll.c, whose log lines tell what
''' a device would have done.
''' </summary>
Public Class NativeTests
   ''' <summary>
   ''' These raw registry calls write a REG_DWORD value directly, so ReadValue gets checked on a
   ''' value that is not a string.
   ''' </summary>
   Private Declare Function RegOpenKeyExW Lib "coredll" (ByVal hkey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
   Private Declare Function RegSetValueExW Lib "coredll" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByRef cbData As Integer) As Integer
   Private Declare Function RegCloseKey Lib "coredll" (ByVal hkey As Integer) As Integer

   ''' <summary>
   ''' Runs wAction with the stand-in's log going to a new file, and returns the lines logged.
   ''' </summary>
   Private Shared Function Logged(ByVal wAction As Action) As String()
      ' GetTempFileName creates the file empty, so ReadAllLines still works when the action logs
      ' nothing.
      Dim wLog As String = Path.GetTempFileName()
      Environment.SetEnvironmentVariable("COREDLL_LOG", wLog)
      Try
         wAction()
      Finally
         ' COREDLL_LOG is cleared even when the action throws, so later tests do not log into this
         ' file. If the action does throw, the read and delete below are skipped.
         Environment.SetEnvironmentVariable("COREDLL_LOG", Nothing)
      End Try
      Logged = File.ReadAllLines(wLog)
      File.Delete(wLog)
   End Function

   <Fact>
   Public Sub RegistryReadsBackStringsAndDwords()
      Registry.CreateNewKey(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest")
      Registry.WriteValue(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest", "Name", "hello")
      Assert.Equal("hello", Registry.ReadValue(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest", "Name"))
      Dim hKey As Integer
      ' A status of 0 means success. samDesired is passed as 0 here.
      Assert.Equal(0, RegOpenKeyExW(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest", 0, 0, hKey))
      ' lpValue is passed ByRef so that the address of the 4-byte Integer is handed over, with
      ' cbData giving its size of 4.
      Assert.Equal(0, RegSetValueExW(hKey, "Count", 0, Registry.REG_DWORD, 1234567, 4))
      RegCloseKey(hKey)
      ' A DWORD comes back as its decimal text, so 1234567 reads as "1234567".
      Assert.Equal("1234567", Registry.ReadValue(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest", "Count"))
      ' A missing value and a missing key both give Nothing rather than an empty string.
      Assert.Null(Registry.ReadValue(Registry.HKEY_CURRENT_USER, "\Software\RegistryTest", "Missing"))
      Assert.Null(Registry.ReadValue(Registry.HKEY_CURRENT_USER, "\Software\Missing", "Name"))
   End Sub

   <Fact>
   Public Sub SettingsRoundTripAndMissingOnesGiveTheDefault()
      Tools.SaveSetting("SettingsTest", "Main", "User", "Anna")
      Tools.SaveSetting("SettingsTest", "Main", "Port", "COM1:")
      Assert.Equal("Anna", Tools.GetSetting("SettingsTest", "Main", "User"))
      ' The default is returned for a missing key and for a missing section alike. Without a
      ' default given, the stored value is returned as is.
      Assert.Equal("COM1:", Tools.GetSetting("SettingsTest", "Main", "Port", "none"))
      Assert.Equal("none", Tools.GetSetting("SettingsTest", "Main", "Speed", "none"))
      Assert.Equal("none", Tools.GetSetting("SettingsTest", "Other", "User", "none"))
   End Sub

   <Fact>
   Public Sub SoundPlaysFilesStreamsAndTheBeep()
      ' The resource is copied to a temporary file so that the same sound gets played both from a
      ' path and from a stream.
      Dim wFile As String = Path.GetTempFileName()
      Using wOut As Stream = File.Create(wFile)
         Tools.GetResource("NorriNor.General.Tests.ding.wav").CopyTo(wOut)
      End Using
      Dim wLines() As String = Logged(Sub()
                                         Call New Sound(wFile).Play(False)
                                         Call New Sound(wFile).Play()
                                         Call New Sound(Tools.GetResource("NorriNor.General.Tests.ding.wav")).Play(False)
                                         Call New Sound(Tools.GetResource("NorriNor.General.Tests.ding.wav")).Play()
                                         Sound.Beep()
                                      End Sub)
      File.Delete(wFile)
      ' ding.wav is 8000 Hz, mono, 8 bits, 0.1 s. Each of the five calls logs one line. File plays
      ' log their path, while stream plays and Beep log "memory" with the same format.
      Dim wFormat As String = ": 8000 Hz, 1 channel(s), 8 bits, 0.100 s"
      ' The "coredll: " prefix is cut off each line before comparing.
      Assert.Equal({"PlaySound " & wFile & wFormat, "PlaySound " & wFile & wFormat, "PlaySound memory" & wFormat, "PlaySound memory" & wFormat, "PlaySound memory" & wFormat}, _
                   Array.ConvertAll(wLines, Function(l) l.Substring("coredll: ".Length)))
   End Sub

   <Fact>
   Public Sub VolumeReadsBackEachLevel()
      ' Every enum level is set and read back, so a level that does not round-trip fails here.
      For Each wLevel As Sound.SoundVolumeEnum In [Enum].GetValues(GetType(Sound.SoundVolumeEnum))
         Sound.SetVolume(wLevel)
         Assert.Equal(wLevel, Sound.GetVolume())
      Next
   End Sub

   ''' <summary>
   ''' Builds a throwaway folder with an AC entry and, optionally, a BAT0 entry. Each entry holds
   ''' its type and its values as one-line text files.
   ''' </summary>
   Private Shared Function PowerFolder(ByVal wOnline As String, ByVal wBattery As Boolean) As String
      Dim wFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
      Directory.CreateDirectory(Path.Combine(wFolder, "AC"))
      File.WriteAllText(Path.Combine(wFolder, "AC/type"), "Mains" & vbLf)
      File.WriteAllText(Path.Combine(wFolder, "AC/online"), wOnline & vbLf)
      If wBattery Then
         Directory.CreateDirectory(Path.Combine(wFolder, "BAT0"))
         File.WriteAllText(Path.Combine(wFolder, "BAT0/type"), "Battery" & vbLf)
         File.WriteAllText(Path.Combine(wFolder, "BAT0/capacity"), "42" & vbLf)
         File.WriteAllText(Path.Combine(wFolder, "BAT0/capacity_level"), "Low" & vbLf)
         File.WriteAllText(Path.Combine(wFolder, "BAT0/status"), "Charging" & vbLf)
      End If
      Return wFolder
   End Function

   <Fact>
   Public Sub SystemPowerReadsMainsAndBattery()
      Try
         ' With online "1", capacity 42, capacity_level Low and status Charging, Read gives
         ' Online, Low Or Charging, and 42.
         Environment.SetEnvironmentVariable("COREDLL_POWER", PowerFolder("1", True))
         Assert.True(SystemPower.Read())
         Assert.Equal(SystemPower.ACLineStatusEnum.Online, SystemPower.ACLineStatus)
         Assert.Equal(SystemPower.BatteryFlagEnum.Low Or SystemPower.BatteryFlagEnum.Charging, SystemPower.BatteryFlag)
         Assert.Equal(42, SystemPower.BatteryLifePercent)
         ' Ticks is kept so the second read can be checked not to go backwards.
         Dim wTicks As Long = SystemPower.Ticks
         Assert.True(wTicks > 0)

         ' Without a BAT0 folder, Read gives Offline, NoSystemBattery, and 255 as the percentage.
         Environment.SetEnvironmentVariable("COREDLL_POWER", PowerFolder("0", False))
         Assert.True(SystemPower.Read())
         Assert.Equal(SystemPower.ACLineStatusEnum.Offline, SystemPower.ACLineStatus)
         Assert.Equal(SystemPower.BatteryFlagEnum.NoSystemBattery, SystemPower.BatteryFlag)
         Assert.Equal(255, SystemPower.BatteryLifePercent)
         Assert.True(SystemPower.Ticks >= wTicks)
      Finally
         ' The variable is cleared so that no other test reads these folders.
         Environment.SetEnvironmentVariable("COREDLL_POWER", Nothing)
      End Try
   End Sub

   <Fact>
   Public Sub NotifySetsTimesAndEventsForNamedApplications()
      ' The results are gathered inside the lambda because Logged returns only the log lines.
      Dim wResults As New List(Of Boolean)
      Dim wLines() As String = Logged(Sub()
                                         ' The time is logged as "2026-12-24 08:30:05" and a
                                         ' Nothing time as "cleared". WakeUp is logged as event
                                         ' 11. The empty and Nothing names return False and log
                                         ' nothing, which leaves three lines.
                                         wResults.Add(Notify.RunAppAtTime("\Windows\alarm.exe", #12/24/2026 8:30:05 AM#))
                                         wResults.Add(Notify.RunAppAtTime("\Windows\alarm.exe", Nothing))
                                         wResults.Add(Notify.RunAppAtEvent("\Windows\alarm.exe", Notify.NotifyEventsEnum.WakeUp))
                                         wResults.Add(Notify.RunAppAtTime("", Now))
                                         wResults.Add(Notify.RunAppAtEvent(Nothing, Notify.NotifyEventsEnum.WakeUp))
                                      End Sub)
      Assert.Equal({True, True, True, False, False}, wResults)
      Assert.Equal({"coredll: CeRunAppAtTime \Windows\alarm.exe: 2026-12-24 08:30:05", _
                    "coredll: CeRunAppAtTime \Windows\alarm.exe: cleared", _
                    "coredll: CeRunAppAtEvent \Windows\alarm.exe: event 11"}, wLines)
   End Sub

   <Fact>
   Public Sub GetDeviceIDComesFromTheMachineID()
      ' Example: a 32-character machine id is upper-cased and split into its first 20 characters,
      ' a hyphen, and the remaining 12.
      Dim wHex As String = File.ReadAllText("/etc/machine-id").Trim().ToUpperInvariant()
      Assert.Equal(wHex.Substring(0, 20) & "-" & wHex.Substring(20), Tools.GetDeviceID())
   End Sub

   <Fact>
   Public Sub NewGUIDIsRandomVersion4()
      Dim wFirst As String = Tools.NewGUID().ToString()
      ' In the lower-case text, index 14 holds the version digit 4 and index 19 one of 8, 9, a or
      ' b. Contains checks that this character appears in "89ab".
      Assert.Equal("4"c, wFirst(14))
      Assert.Contains(wFirst.Substring(19, 1), "89ab")
      ' Two calls in a row must not give the same value.
      Assert.NotEqual(wFirst, Tools.NewGUID().ToString())
   End Sub

   <Fact>
   Public Sub ShellShortcutPasswordAndIdleTimer()
      Dim wDocument As String = Path.GetTempFileName()
      ' The shortcut path is the document path plus ".lnk". The document exists, because
      ' GetTempFileName created it.
      Dim wShortcut As String = wDocument & ".lnk"
      ' CheckPassword is compared against COREDLL_PASSWORD, which is cleared afterwards so that
      ' later checks do not see "secret".
      Environment.SetEnvironmentVariable("COREDLL_PASSWORD", "secret")
      Try
         Assert.True(Tools.CheckPassword("secret"))
         Assert.False(Tools.CheckPassword("wrong"))
      Finally
         Environment.SetEnvironmentVariable("COREDLL_PASSWORD", Nothing)
      End Try
      Assert.True(Tools.CreateShortcut(wShortcut, "\Windows\pword.exe"))
      Assert.Equal("18#\Windows\pword.exe", File.ReadAllText(wShortcut))
      Dim wLines() As String = Logged(Sub()
                                         Tools.ShellExecute(wDocument)
                                         Tools.SystemIdleTimerReset()
                                      End Sub)
      ' ShellExecute is logged as ShellExecuteEx opening the document, and the idle timer reset as
      ' one line of its own.
      Assert.Equal({"coredll: ShellExecuteEx opens " & wDocument, "coredll: SystemIdleTimerReset"}, wLines)
      File.Delete(wDocument)
      File.Delete(wShortcut)
   End Sub
End Class
