' Wraps the coredll registry calls for string and DWORD values under a root key. Each public
' method opens or creates a key, does one read or write through a private helper, then closes the
' handle, so no handle outlives a call. ReadValue goes through QueryValueEx, which first asks for
' the value's type and size and then reads it with the matching declaration; WriteValue goes
' through SetValueEx, which sizes the data from its type.
Imports Microsoft.VisualBasic.Strings

Public Class Registry
   ''' <summary>
   ''' Predefined root keys passed as lSection; the registry treats these fixed values as
   ''' already-open handles, so they are never closed here.
   ''' </summary>
   Public Const HKEY_CURRENT_USER As Integer = &H80000001
   Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
   Public Const REG_DWORD As Integer = 4
   Public Const REG_SZ As Integer = 1
   Private Const NO_ERROR As Integer = 0
   Private Const ERROR_NONE As Integer = 0
   Private Const KEY_ALL_ACCESS As Integer = &H3F
   Private Const REG_OPTION_NON_VOLATILE As Integer = 0

   Public Shared Sub CreateNewKey(ByVal lSection As Integer, ByVal sNewKeyName As String)
      Dim hKey As Integer, lRetVal As Integer
      ' Opens the key, creating it if absent; the handle is closed at once, so the call only makes
      ' sure the key exists.
      lRetVal = RegCreateKeyEx(lSection, sNewKeyName, 0, 0&, 0&, 0&, 0&, hKey, lRetVal)
      RegCloseKey(hKey)
   End Sub

   Public Shared Function ReadValue(ByVal lSection As Integer, ByVal sKeyName As String, ByVal sValueName As String) As String
      Dim lRetVal As Integer, hKey As Integer, sValue As String
      lRetVal = RegOpenKeyEx(lSection, sKeyName, 0, 0, hKey)
      ' If QueryValueEx meets a type other than REG_SZ or REG_DWORD it leaves sValue unset, so the
      ' result is Nothing.
      lRetVal = QueryValueEx(hKey, sValueName, sValue)
      ReadValue = sValue
      RegCloseKey(hKey)
   End Function

   Public Shared Sub WriteValue(ByVal lSection As Integer, ByVal sKeyName As String, ByVal sValueName As String, ByVal vValueSetting As String)
      Dim hKey As Integer, lRetVal As Integer
      lRetVal = RegOpenKeyEx(lSection, sKeyName, 0, 0, hKey)
      lRetVal = SetValueEx(hKey, sValueName, REG_SZ, vValueSetting)
      RegCloseKey(hKey)
   End Sub

   Private Shared Function SetValueEx(ByVal hkey As Integer, ByVal sValueName As String, ByVal lType As Integer, ByVal vValue As String) As Integer
      Dim lValue As Integer, lResult As Integer, lDataBufferSize As Integer, sValue As String

      Select Case lType
         Case REG_SZ
            ' The terminator is counted in the size, and the W entry point takes UTF-16, so bytes
            ' are characters times two: "abc" becomes 4 characters and 8 bytes.
            sValue = vValue & Chr(0)
            lResult = RegSetValueExString(hkey, sValueName, 0, lType, sValue, Len(sValue) * 2)
         Case REG_DWORD
            ' CInt parses the text, so a non-numeric string throws here before anything is
            ' written.
            lValue = CInt(vValue)
            lDataBufferSize = 4
            lResult = RegSetValueExInt32(hkey, sValueName, 0, lType, lValue, lDataBufferSize)
      End Select

      SetValueEx = lResult
   End Function

   Private Declare Function RegCloseKey Lib "Coredll" (ByVal hkey As Integer) As Integer
   Private Declare Function RegCreateKeyEx Lib "Coredll" Alias "RegCreateKeyExW" (ByVal hkey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As Integer, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByVal lpdwDisposition As Integer) As Integer
   Private Declare Function RegDeleteKey Lib "Coredll" Alias "RegDeleteKeyW" (ByVal hkey As Integer, ByVal lpSubKey As String) As Integer
   Private Declare Function RegOpenKeyEx Lib "Coredll" Alias "RegOpenKeyExW" (ByVal hkey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
   ''' <summary>
   ''' These three aliases of RegQueryValueExW differ only in how lpData is marshaled: a 4-byte
   ''' integer by reference, an integer passed as 0 to ask only for type and size, or a string
   ''' buffer.
   ''' </summary>
   Private Declare Function RegQueryValueExInt32 Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
   Private Declare Function RegQueryValueEx Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
   Private Declare Function RegQueryValueExString Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
   Private Declare Function RegSetValueExInt32 Lib "Coredll" Alias "RegSetValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByRef cbData As Integer) As Integer
   Private Declare Function RegSetValueExString Lib "Coredll" Alias "RegSetValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer

   Private Shared Function QueryValueEx(ByVal lhKey As Integer, ByVal szValueName As String, ByRef vValue As String) As Integer
      Dim cch As Integer, lrc As Integer, lType As Integer, lValue As Integer, sValue As String

      ' With a null data pointer the call fills only lType and cch, the value's size in bytes,
      ' which the second call then reuses as the buffer size.
      lrc = RegQueryValueEx(lhKey, szValueName, 0&, lType, 0&, cch)
      Select Case lType
         Case REG_SZ
            ' The buffer length in characters is taken from the byte count, which leaves spare
            ' room. The text is cut at its terminator, so that room is not returned.
            sValue = New String(" "c, cch + 10)
            lrc = RegQueryValueExString(lhKey, szValueName, 0&, lType, sValue, cch)
            If lrc = ERROR_NONE Then vValue = Split(sValue, Chr(0))(0) Else vValue = ""

         Case REG_DWORD
            lrc = RegQueryValueExInt32(lhKey, szValueName, 0&, lType, lValue, cch)
            ' A DWORD comes back as its decimal text; on an error either case yields an empty
            ' string.
            If lrc = ERROR_NONE Then vValue = CStr(lValue) Else vValue = ""

         Case Else
            lrc = -1
      End Select

      QueryValueEx = lrc
   End Function
End Class
