Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices

#Region "Class Tools"
''' <summary>
''' Shared helpers that wrap Windows CE native calls, plus a few date and path conversions.
''' </summary>
Public Class Tools
   Private Class ConstValues
      Public Const ByteArraySize As Integer = 16
      Public Const VariantByte As Integer = 8
      Public Const VariantByteMask As Integer = &H3F  ' 0b00111111
      Public Const VariantByteShift As Integer = 6
      Public Const VersionByte As Integer = 7
      Public Const VersionByteMask As Integer = &HF  ' 0b00001111
      Public Const VersionByteShift As Integer = 4
   End Class

#Region "Declaration des API externes"
   Private Class WinApi
      Public Const PROV_RSA_FULL As Integer = 1
      Public Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000

      <DllImport("coredll.dll", EntryPoint:="CryptAcquireContext")> _
      Public Shared Function CryptAcquireContext( _
         ByRef phProv As IntPtr, ByVal pszContainer As String, _
         ByVal pszProvider As String, ByVal dwProvType As Integer, _
         ByVal dwFlags As Integer) As Boolean
      End Function

      <DllImport("coredll.dll", EntryPoint:="CryptReleaseContext")> _
      Public Shared Function CryptReleaseContext( _
         ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
      End Function

      <DllImport("coredll.dll", EntryPoint:="CryptGenRandom")> _
      Public Shared Function CryptGenRandom( _
         ByVal hProv As IntPtr, ByVal dwLen As Integer, _
         ByVal pbBuffer() As Byte) As Boolean
      End Function
   End Class

   Private Enum GuidVariant As Integer
      ' There are other variants, but they are not used in this code.	
      ReservedNCS = 0
      Standard = 2
      ReservedMicrosoft = 6
      ReservedFuture = 7
   End Enum

   Private Enum GuidVersion As Integer
      ' There are other versions, but they are not used in this code.
      TimeBased = 1
      Reserved = 2
      NameBased = 3
      Random = 4
   End Enum
#End Region

#Region "Methods"
   ''' <summary>
   ''' GetCallingAssembly picks the caller's assembly, so the resource name must be one embedded in
   ''' the calling code, not in this library.
   ''' </summary>
   Public Shared Function GetResource(ByVal wName As String) As System.IO.Stream
      Return Reflection.Assembly.GetCallingAssembly.GetManifestResourceStream(wName)
   End Function

   ''' <summary>
   ''' The path comes from the calling assembly's CodeBase, a file URI whose local path is taken,
   ''' so it is the caller's folder.
   ''' </summary>
   Public Shared Function GetApplicationPath() As String
      Return IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetCallingAssembly.GetName.CodeBase).LocalPath)
   End Function

   ''' <summary>
   ''' Produces yyyyMMdd, the form that StringToDate reads back.
   ''' </summary>
   Public Shared Function DateToString(ByVal wDate As Date) As String
      Return Format(wDate, "yyyyMMdd")
   End Function

   Public Shared Function StringToDate(ByVal wString As String) As Date
      Dim wDateString As String
      ' Reorders yyyyMMdd into yyyy-MM-dd, which CDate reads the same in every culture, so the
      ' input must be eight digits laid out as yyyyMMdd.
      wDateString = Left(wString, 4) & "-" & Mid(wString, 5, 2) & "-" & Mid(wString, 7, 2)
      Return CDate(wDateString)
   End Function

   Public Shared Function GetDeviceID() As String
      Dim outBuff() As Byte
      Dim pdwBytesReturned, dwPresetIDOffset, dwPresetIDSize, dwPlatformIDOffset, dwPlatformIDSize, nOutBuffSize, Counter As Integer
      Dim hexDevice As System.Text.StringBuilder
      Dim sDeviceID As String
      Dim bErrorState As Boolean

      'initialize the output buffer to the size of the
      ' device ID structure (20 byte members)
      ReDim outBuff(19)

      bErrorState = False

      ' get the size of output buffer in bytes
      nOutBuffSize = outBuff.Length

      ' store the size at the start of the buffer;
      ' native code expects size of buffer here
      BitConverter.GetBytes(nOutBuffSize).CopyTo(outBuff, 0)
      pdwBytesReturned = 0
      ' The loop ends only on success. An insufficient-buffer reply resizes and retries, and any
      ' other error throws.
      Do Until bErrorState
         Dim gle As Integer
         If (KernelIoControl( _
         &H1010054, _
         IntPtr.Zero, _
         0, _
         outBuff, _
         nOutBuffSize, _
         pdwBytesReturned)) = True Then
            ' If the call succeeds, we exit the loop via this path
            bErrorState = True
         Else
            gle = Marshal.GetLastWin32Error
            Select Case gle
               Case 50 ' ERROR_NOT_SUPPORTED
                  Throw New NotSupportedException _
                  ("IOCTL_HAL_GET_DEVICEID is not supported on this device", _
                  New System.ComponentModel.Win32Exception(gle))
               Case 122 ' ERROR_INSUFFICIENT_BUFFER
                  'resize output buffer per request of 
                  ' native code in output buffer
                  nOutBuffSize = BitConverter.ToInt32(outBuff, 0)
                  ' ReDim takes an upper bound, so the array is one byte longer than the size
                  ' stored in its first four bytes.
                  ReDim outBuff(nOutBuffSize)
                  'store new size at start of buffer
                  BitConverter.GetBytes(nOutBuffSize).CopyTo(outBuff, 0)
                  'we do not set the ErrorState here; we keep
                  ' trying until we succeed or get an unexpected error
               Case Else
                  Throw New System.ComponentModel.Win32Exception(gle, _
                  "Unexpected error")
            End Select
         End If
      Loop

      'The returned structure starts with
      ' 4 bytes indicating the size of the structure, followed by 
      ' a series of 4-byte integer offsets and lengths of
      ' variable portions of the structure.
      dwPresetIDOffset = BitConverter.ToInt32(outBuff, 4)
      ' These offsets are byte positions counted from the start of outBuff.
      dwPresetIDSize = BitConverter.ToInt32(outBuff, 8)
      dwPlatformIDOffset = BitConverter.ToInt32(outBuff, 12)
      dwPlatformIDSize = BitConverter.ToInt32(outBuff, 16)

      ' Start constructing the string from the bytes.
      hexDevice = New System.Text.StringBuilder
      For Counter = dwPresetIDOffset To dwPresetIDOffset + dwPresetIDSize - 1
         hexDevice.Append(String.Format("{0:X2}", outBuff(Counter)))
      Next
      For Counter = dwPlatformIDOffset To dwPlatformIDOffset + dwPlatformIDSize - 1
         hexDevice.Append(String.Format("{0:X2}", outBuff(Counter)))
      Next

      'format the concatenated string with hyphens
      sDeviceID = Left(hexDevice.ToString, 20) & "-" & Right(hexDevice.ToString, 12)

      Return sDeviceID
   End Function

   Public Shared Sub ShellExecute(ByVal wDocument As String)
      Dim wLength As Integer
      Dim wPtr As IntPtr
      Dim wExecute As SHELLEXECUTEEX
      ' UTF-16 takes two bytes per character, plus two bytes for the terminator. A 10-character
      ' path needs 22 bytes.
      wLength = wDocument.Length * 2 + 2
      ' &H40 asks for zero-filled memory, so the two bytes left uncopied stay zero and end the
      ' string.
      wPtr = LocalAlloc(&H40, wLength)
      Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(wDocument), 0, wPtr, wLength - 2)
      wExecute = New SHELLEXECUTEEX
      ' This must equal the size of the native structure that the shell call expects.
      wExecute.cbSize = 60
      wExecute.dwHotKey = 0
      wExecute.fMask = 0
      wExecute.hIcon = IntPtr.Zero
      wExecute.hInstApp = IntPtr.Zero
      wExecute.hProcess = IntPtr.Zero
      wExecute.lpClass = IntPtr.Zero
      wExecute.lpDirectory = IntPtr.Zero
      wExecute.lpIDList = IntPtr.Zero
      wExecute.lpParameters = IntPtr.Zero
      wExecute.lpVerb = IntPtr.Zero
      wExecute.nShow = 0
      wExecute.lpFile = wPtr

      ShellExecuteAPI(wExecute)

      ' The buffer is freed only after the call returns, because the native call reads lpFile
      ' during it.
      LocalFree(wPtr)
   End Sub

   Public Shared Function NewGUID() As Guid
      Dim hProv As IntPtr = IntPtr.Zero
      NewGUID = Guid.Empty
      Try
         Dim bytes(ConstValues.ByteArraySize - 1) As Byte
         ' A verify context needs no key container, since only random bytes are drawn from it.
         If Not WinApi.CryptAcquireContext(hProv, Nothing, Nothing, _
            WinApi.PROV_RSA_FULL, WinApi.CRYPT_VERIFYCONTEXT) Then
            Throw New SystemException("Failed  to acquire cryptography  handle.")
         End If

         ' Generate cryptographically strong random bytes
         If Not WinApi.CryptGenRandom( _
            hProv, bytes.Length, bytes) Then
            Throw New SystemException _
               ("Failed  to generate  cryptography random  bytes.")
         End If

         'Clear first variant byte	
         bytes(ConstValues.VariantByte) = CType _
            (bytes(ConstValues.VariantByte) And ConstValues.VariantByteMask, Byte)
         'Set  first variant byte	
         bytes(ConstValues.VariantByte) = CType _
            (bytes(ConstValues.VariantByte) Or _
            (CType(GuidVariant.Standard, Byte) << ConstValues.VariantByteShift), Byte)

         'Clear second version byte	
         bytes(ConstValues.VersionByte) = CType _
            (bytes(ConstValues.VersionByte) And ConstValues.VersionByteMask, Byte)
         'Set  second version byte	
         bytes(ConstValues.VersionByte) = CType _
            (bytes(ConstValues.VersionByte) Or _
            (CType(GuidVersion.Random, Byte) << ConstValues.VersionByteShift), Byte)

         ' After the masking above, byte 8 is 10xxxxxx (Standard 2 << 6 = &H80) and byte 7 is
         ' 0100xxxx (Random 4 << 4 = &H40). This constructor reads bytes 6 and 7 as a
         ' little-endian field, so byte 7 is its high byte. In text form the third group starts
         ' with 4, and the fourth starts with 8, 9, A or B.
         NewGUID = New Guid(bytes)
      Finally
         ' The handle is released only when acquisition set one. It still runs when either native
         ' call throws.
         If Not hProv.Equals(IntPtr.Zero) Then
            WinApi.CryptReleaseContext(hProv, 0)
         End If
      End Try
   End Function

   ''' <summary>
   ''' Values live under HKEY_LOCAL_MACHINE at \Software\AppName\Section. In VB, Nothing compares
   ''' equal to "", so a missing key, a missing value or an empty string all return DefaultValue.
   ''' </summary>
   Public Shared Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
      Dim strPath, strValue As String
      strPath = String.Format("\Software\{0}\{1}", AppName, Section)
      strValue = Registry.ReadValue(Registry.HKEY_LOCAL_MACHINE, strPath, Key)
      If strValue = "" Then
         Return DefaultValue
      Else
         Return strValue
      End If
   End Function

   Public Shared Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
      Dim strPath As String
      strPath = String.Format("\Software\{0}\{1}", AppName, Section)
      ' Creating the key first lets WriteValue open a key that did not exist before. An existing
      ' key is opened and left unchanged.
      Registry.CreateNewKey(Registry.HKEY_LOCAL_MACHINE, strPath)
      Registry.WriteValue(Registry.HKEY_LOCAL_MACHINE, strPath, Key, Setting)
   End Sub

   Public Shared Sub SystemIdleTimerReset()
      SystemIdleTimerReset_API()
   End Sub

   Public Shared Function CreateShortcut(ByVal Shortcut As String, ByVal Target As String) As Boolean
      Return SHCreateShortcut(Shortcut, Target)
   End Function

   Public Shared Function CheckPassword(ByVal Password As String) As Boolean
      Return CheckPassword_API(Password)
   End Function

   ''' <summary>
   ''' Adds ES_NUMBER (&amp;H2000) to the edit control's GWL_STYLE (-16). Returns True whatever the
   ''' native calls do.
   ''' </summary>
   Public Shared Function SetTextBoxNumeric(ByVal wTextBox As System.Windows.Forms.TextBox) As Boolean
      Dim hwndEdit As IntPtr
      Dim dwStyle As Integer

      ' Taking mouse capture makes GetCapture return this control's native handle. Capture is
      ' released right after.
      wTextBox.Capture = True
      hwndEdit = GetCapture()
      wTextBox.Capture = False

      dwStyle = GetWindowLong(hwndEdit, GWL_STYLE)

      dwStyle = dwStyle Or ES_NUMBER
      SetWindowLong(hwndEdit, GWL_STYLE, dwStyle)

      Return True
   End Function

   Public Shared Function GetHandle(ByVal wForm As System.Windows.Forms.Form) As IntPtr
      If wForm Is Nothing Then
         Throw New ArgumentException
      End If

      Dim wResult As IntPtr = IntPtr.Zero
      Dim wCapture As Boolean

      ' The caller's capture state is restored afterwards. Returns IntPtr.Zero if capture could
      ' not be taken.
      wCapture = wForm.Capture

      If wCapture = False Then wForm.Capture = True

      If wForm.Capture = True Then wResult = GetCapture()

      wForm.Capture = wCapture

      Return wResult
   End Function

   Public Shared Function GetHandle(ByVal wControl As System.Windows.Forms.Control) As IntPtr
      If wControl Is Nothing Then
         Throw New ArgumentException
      End If

      Dim wResult As IntPtr = IntPtr.Zero
      Dim wCapture As Boolean

      wCapture = wControl.Capture

      If wCapture = False Then wControl.Capture = True

      If wControl.Capture = True Then wResult = GetCapture()
      wControl.Capture = wCapture

      Return wResult
   End Function

   Public Shared Sub SetFlottingWindow(ByVal wForm As System.Windows.Forms.Form, ByVal wLocation As Point, ByVal wSize As Size)
      If wForm Is Nothing Then
         Throw New ArgumentException
      End If

      wForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
      wForm.ControlBox = False

      Dim wHandle As IntPtr
      wHandle = GetHandle(wForm)

      Dim mask As Integer = WS_SYSMENU Or WS_MINIMIZEBOX Or WS_MAXIMIZEBOX
      Dim attrib As Integer = WS_POPUP Or WS_CAPTION
      ' This replaces the whole window style with attrib minus the mask bits, rather than adding
      ' to the current style.
      Dim lpWndStl As Integer = attrib And (Not mask)
      SetWindowLong(wHandle, GWL_STYLE, lpWndStl)
      wForm.Size = wSize
      wForm.Location = wLocation
   End Sub

#End Region
End Class
#End Region
