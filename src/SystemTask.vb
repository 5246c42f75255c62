' Lists native windows as Window objects, each holding a nonzero handle and reading its title and
' visibility from the system on every property access. GetWindows obtains a form's native handle
' by briefly taking mouse capture, then walks the windows at that handle's level from first to
' last in Z order. The Window constructor's check never trips in that walk, because the loop stops
' at a zero handle.
#Region "Imports directives"
Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices
#End Region

#Region "SystemTask class"
Public Class SystemTask
#Region "Window Sub Class"

   Public Class Window
#Region "Members"
      Private _Handle As IntPtr = IntPtr.Zero
#End Region

#Region "Properties"

      Public ReadOnly Property Handle() As IntPtr
         Get
            Return _Handle
         End Get
      End Property

      ''' <summary>
      ''' Not cached: each read calls the API, so the text follows later title changes.
      ''' </summary>
      Public ReadOnly Property Text() As String
         Get
            Return GetText()
         End Get
      End Property

      Public ReadOnly Property Visible() As Boolean
         Get
            Return IsWindowVisible(_Handle)
         End Get
      End Property
#End Region

#Region "Methods"
      Public Sub New(ByVal wHandle As IntPtr)
         If wHandle.Equals(IntPtr.Zero) Then
            Throw New ArgumentException
         Else
            _Handle = wHandle
         End If
      End Sub

      Private Function GetText() As String
         Dim lTabNameLength As Integer
         Dim TabName() As Byte

         ' The count excludes the terminator and is 0 both for an empty title and on failure,
         ' which the Else branch returns as an empty string.
         lTabNameLength = GetWindowTextLength(_Handle)    'Obtenir le nom de la fenêtre de l'onglet
         If lTabNameLength > 0 Then                        'S'il y a un texte à obtenir...

            ' nMaxCount counts characters, including the terminator. The buffer holds those
            ' nMaxCount UTF-16 characters, two bytes each, whatever the title's length.
            ReDim TabName((lTabNameLength + 2) * 2 - 1)
            GetWindowText(_Handle, TabName, lTabNameLength + 2)

            ' Decodes the title's own lTabNameLength characters, without the terminator. A
            ' 5-character title gives 10 bytes.
            Return System.Text.Encoding.Unicode.GetString(TabName, 0, lTabNameLength * 2)
         Else
            Return ""
         End If
      End Function
#End Region
   End Class

#End Region

#Region "Declaration des API externes"
   Private Const GW_HWNDFIRST As Integer = 0
   Private Const GW_HWNDLAST As Integer = 1
   Private Const GW_HWNDNEXT As Integer = 2
   Private Const GW_HWNDPREV As Integer = 3
   Private Const GW_CHILD As Integer = 5

   Private Declare Function GetActiveWindow Lib "coredll.dll" () As IntPtr
   Private Declare Function GetWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
   Private Declare Function GetWindowTextLength Lib "coredll.dll" (ByVal hWnd As IntPtr) As Integer
   Private Declare Function GetWindowText Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal TabName() As Byte, ByVal nMaxCount As Integer) As Integer
   Private Declare Function GetCapture Lib "coredll.dll" () As IntPtr
   Private Declare Sub SetActiveWindow Lib "coredll.dll" (ByVal hWnd As IntPtr)
   Private Declare Sub SetForegroundWindow Lib "coredll.dll" (ByVal hwnd As IntPtr)

   Private Const GWL_STYLE As Integer = (-16)
   Private Const GWL_EXSTYLE As Integer = (-20)

   Private Const WS_VISIBLE As Long = &H10000000
   Private Const WS_CHILD As Long = &H40000000

   Private Const WS_EX_TOOLWINDOW As Integer = &H80
   Private Const WS_EX_ABOVESTARTUP As Integer = &H20000000

   Private Declare Function GetWindowLong Lib "coredll.dll" ( _
      ByVal hWnd As IntPtr, _
      ByVal nIndex As Int16) As Integer

   Private Declare Function IsWindowVisible Lib "coredll.dll" ( _
      ByVal hWnd As IntPtr) As Boolean

   Private Declare Sub DestroyWindow Lib "coredll.dll" ( _
      ByVal hWnd As IntPtr)
#End Region

#Region "Methods"
   Public Shared Function GetWindows(ByVal wForm As System.Windows.Forms.Form) As Collection
      If wForm Is Nothing Then
         Throw New ArgumentException
      End If

      Dim hwndTab, wEnumWindow As IntPtr
      Dim wWindow As Window

      Dim wWindows As New Collection

      ' Setting Capture makes the form's window the capture window, so GetCapture returns its
      ' handle; capture is released again only if the form did not already hold it.
      If wForm.Capture = False Then
         wForm.Capture = True
         hwndTab = GetCapture()
         wForm.Capture = False
      Else
         hwndTab = GetCapture()
      End If

      ' GW_HWNDFIRST gives the window of the same kind as the form's that is highest in Z order,
      ' so a top-level form yields a walk of the top-level windows.
      wEnumWindow = GetWindow(hwndTab, GW_HWNDFIRST)
      Do Until wEnumWindow.Equals(IntPtr.Zero)
         wWindow = New Window(wEnumWindow)
         wWindows.Add(wWindow)
         ' GW_HWNDNEXT steps down the Z order; the Collection keeps that order, with the first
         ' window at index 1.
         wEnumWindow = GetWindow(wEnumWindow, GW_HWNDNEXT)
      Loop

      Return wWindows
   End Function

#End Region
End Class
#End Region
