''' <summary>
''' Calls each job of the library once and prints what came back. Usage: Example.exe [file.wav]
''' </summary>
Module Program
   ''' <summary>
   ''' WindowHost.Start is called first so that the window helpers used later get their coredll
   ''' window calls answered. Everything before the form part runs without a window.
   ''' </summary>
   Sub Main(ByVal wArgs() As String)
      WindowHost.Start()

      ' The same application, section and key are written and then read back, so this prints Anna.
      ' The tests check the same round trip.
      Tools.SaveSetting("Example", "Main", "User", "Anna")
      Console.WriteLine("GetSetting: " & Tools.GetSetting("Example", "Main", "User"))
      ' The key path begins with a backslash. This is the same form the tests pass straight to
      ' RegOpenKeyExW.
      Registry.CreateNewKey(Registry.HKEY_CURRENT_USER, "\Software\Example")
      Registry.WriteValue(Registry.HKEY_CURRENT_USER, "\Software\Example", "Port", "COM1:")
      Console.WriteLine("ReadValue: " & Registry.ReadValue(Registry.HKEY_CURRENT_USER, "\Software\Example", "Port"))

      Sound.Beep()
      ' A path given on the command line is played from disk. Without one, ding.wav is played from
      ' the resources embedded in the assembly that holds Sound.
      If wArgs.Length > 0 Then
         Call New Sound(wArgs(0)).Play(False)
      Else
         Call New Sound(GetType(Sound).Assembly.GetManifestResourceStream("NorriNor.General.ding.wav")).Play(False)
      End If
      ' The tests check that GetVolume returns each level SetVolume was given, so this should
      ' print MoyenBas.
      Sound.SetVolume(Sound.SoundVolumeEnum.MoyenBas)
      Console.WriteLine("GetVolume: " & Sound.GetVolume().ToString())

      ' VB evaluates arguments left to right, so Read runs first. The three properties after it
      ' then show the values that this call just filled.
      Console.WriteLine("SystemPower.Read: {0}, AC {1}, battery {2}, {3} %", SystemPower.Read(), SystemPower.ACLineStatus, SystemPower.BatteryFlag, SystemPower.BatteryLifePercent)
      ' The tests expect True for a named program and False for an empty or Nothing name.
      Console.WriteLine("RunAppAtTime: " & Notify.RunAppAtTime("\Windows\alarm.exe", Now.AddHours(1)))
      Console.WriteLine("RunAppAtEvent: " & Notify.RunAppAtEvent("\Windows\alarm.exe", Notify.NotifyEventsEnum.WakeUp))
      Console.WriteLine("GetDeviceID: " & Tools.GetDeviceID())
      Console.WriteLine("NewGUID: " & Tools.NewGUID().ToString())
      ' The tests check that DateToString gives "20261215" for this date in both fr-FR and en-US,
      ' and that StringToDate reads that text back.
      Console.WriteLine("DateToString: " & Tools.DateToString(#12/15/2026#) & ", StringToDate: " & Tools.StringToDate("20261215").ToLongDateString())
      Console.WriteLine("GetApplicationPath: " & Tools.GetApplicationPath())
      Dim wShortcut As String = IO.Path.Combine(IO.Path.GetTempPath(), "Example.lnk")
      ' The file is read back right away to show what CreateShortcut wrote. For \Windows\pword.exe
      ' the tests expect the text "18#\Windows\pword.exe".
      Console.WriteLine("CreateShortcut: " & Tools.CreateShortcut(wShortcut, "\Windows\alarm.exe") & ", " & IO.File.ReadAllText(wShortcut))
      Console.WriteLine("CheckPassword: " & Tools.CheckPassword("1234"))
      Tools.SystemIdleTimerReset()
      ' This opens the shortcut created just above. When COREDLL_LOG is set, the call logs
      ' "ShellExecuteEx opens" followed by the path.
      Tools.ShellExecute(wShortcut)
      ' Everything printed so far is pushed out before the window part starts.
      Console.Out.Flush()

      ' The columns start only 10 wide so that the widths printed after Autosize show whether it
      ' changed them.
      Dim wList As New ListView With {.View = View.Details, .Dock = DockStyle.Top}
      wList.Columns.Add("Name", 10)
      wList.Columns.Add("Value", 10)
      wList.Items.Add(New ListViewItem({"Port", "COM1:"}))
      Dim wBox As New TextBox With {.Top = 150}
      Using wForm As New Form With {.Text = "Example"}
         wForm.Controls.AddRange({wList, wBox})
         ' Show and DoEvents make the form and its controls real windows with handles before any
         ' helper runs. WindowHost finds a control only through Control.FromHandle and answers
         ' zero otherwise.
         wForm.Show()
         Application.DoEvents()
         ListviewTools.Autosize(wList)
         Console.WriteLine("Autosize: column widths {0} and {1}", wList.Columns(0).Width, wList.Columns(1).Width)
         ' The tests expect GridLines and MultiSelect to both be True after these two calls, so
         ' reading the properties shows what the calls did.
         ListviewTools.SetGridLines(wList)
         ListviewTools.SetMultiSelect(wList)
         Console.WriteLine("SetGridLines: {0}, SetMultiSelect: {1}", wList.GridLines, wList.MultiSelect)
         Console.WriteLine("SetTextBoxNumeric: " & Tools.SetTextBoxNumeric(wBox))
         ' The CType picks the Control overload of GetHandle. The form goes to the Form overload.
         Console.WriteLine("GetHandle: form {0}, text box {1}", Tools.GetHandle(wForm), Tools.GetHandle(CType(wBox, Control)))
         ' The tests expect no border, no control box, and the given location and size afterwards.
         Tools.SetFlottingWindow(wForm, New Point(20, 20), New Size(240, 200))
         Console.WriteLine("SetFlottingWindow: {0}, {1}", wForm.FormBorderStyle, wForm.Bounds)
         ' The tests show GetWindows listing the open forms in Application.OpenForms order, hidden
         ' ones included.
         For Each wWindow As SystemTask.Window In SystemTask.GetWindows(wForm)
            Console.WriteLine("GetWindows: {0} '{1}' visible {2}", wWindow.Handle, wWindow.Text, wWindow.Visible)
         Next
         ' The form is closed inside the Using block, before it is disposed.
         wForm.Close()
      End Using
   End Sub
End Module
