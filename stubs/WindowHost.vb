Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The window part of the coredll stand-in, on the Windows Forms side: stubs/coredll.c hands its
''' window calls to Answer, which reads and sets the state of the open forms and their controls.
''' Start registers it once; a program calls Start before it uses the library's window helpers.
''' </summary>
Public Class WindowHost
   Private Const GW_HWNDFIRST As Integer = 0
   Private Const GW_HWNDNEXT As Integer = 2
   Private Const GWL_STYLE As Integer = -16
   Private Const LVM_SETEXTENDEDLISTVIEWSTYLE As Integer = 4096 + 54
   Private Const LVM_GETEXTENDEDLISTVIEWSTYLE As Integer = 4096 + 55
   Private Const LVM_SETCOLUMNWIDTH As Integer = 4126
   Private Const LVS_EX_GRIDLINES As Integer = &H1
   Private Const LVS_EX_HEADERDRAGDROP As Integer = &H10
   Private Const LVS_EX_FULLROWSELECT As Integer = &H20
   Private Const LVS_SINGLESEL As Integer = &H4

   <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
   Private Delegate Function WindowHostProc(ByVal wCall As String, ByVal hWnd As IntPtr, ByVal a As Integer, ByVal b As Integer, ByVal c As IntPtr) As IntPtr

   Private Declare Sub SetWindowHost Lib "coredll" (ByVal wHost As WindowHostProc)

   ' Kept so that the delegate lives as long as the native side may call it.
   Private Shared _Host As WindowHostProc
   Private Shared ReadOnly _Styles As New Dictionary(Of IntPtr, Integer)

   Public Shared Sub Start()
      If _Host Is Nothing Then
         _Host = AddressOf Answer
         SetWindowHost(_Host)
      End If
   End Sub

   Private Shared Function Answer(ByVal wCall As String, ByVal hWnd As IntPtr, ByVal a As Integer, ByVal b As Integer, ByVal c As IntPtr) As IntPtr
      If wCall = "GetCapture" Then Return FindCapture(Application.OpenForms)
      Dim wControl As Control = Control.FromHandle(hWnd)
      If wControl Is Nothing Then Return IntPtr.Zero
      Select Case wCall
         Case "GetWindow" : Return GetSibling(wControl, a)
         Case "GetWindowTextLength" : Return New IntPtr(wControl.Text.Length)
         Case "GetWindowText" : Return New IntPtr(CopyText(wControl.Text, c, a))
         Case "IsWindowVisible" : Return New IntPtr(If(wControl.Visible, 1, 0))
         Case "SendMessageW" : Return New IntPtr(SendListViewMessage(TryCast(wControl, ListView), a, b, c.ToInt32()))
         Case "GetWindowLongW" : Return New IntPtr(If(a = GWL_STYLE, GetStyle(wControl), 0))
         Case "SetWindowLongW" : Return New IntPtr(If(a = GWL_STYLE, SetStyle(wControl, b), 0))
      End Select
      Return IntPtr.Zero
   End Function

   ''' <summary>
   ''' The handle of the first control, forms and their children searched in turn, whose Capture is
   ''' True; else zero.
   ''' </summary>
   Private Shared Function FindCapture(ByVal wControls As IEnumerable) As IntPtr
      For Each wControl As Control In wControls
         If wControl.Capture Then Return wControl.Handle
         Dim wFound As IntPtr = FindCapture(wControl.Controls)
         If wFound <> IntPtr.Zero Then Return wFound
      Next
      Return IntPtr.Zero
   End Function

   ''' <summary>
   ''' Siblings follow the parent's Controls order, or Application.OpenForms for a form.
   ''' </summary>
   Private Shared Function GetSibling(ByVal wControl As Control, ByVal uCmd As Integer) As IntPtr
      Dim wSiblings As List(Of Control) = CType(If(wControl.Parent Is Nothing, Application.OpenForms, wControl.Parent.Controls), IEnumerable).Cast(Of Control).ToList()
      Dim wIndex As Integer = wSiblings.Count
      If uCmd = GW_HWNDFIRST Then wIndex = 0
      If uCmd = GW_HWNDNEXT Then wIndex = wSiblings.IndexOf(wControl) + 1
      Return If(wIndex < wSiblings.Count, wSiblings(wIndex).Handle, IntPtr.Zero)
   End Function

   ''' <summary>
   ''' Writes at most nMaxCount UTF-16 characters, the terminator included, and returns how many
   ''' characters of the text it wrote.
   ''' </summary>
   Private Shared Function CopyText(ByVal wText As String, ByVal lpString As IntPtr, ByVal nMaxCount As Integer) As Integer
      If nMaxCount <= 0 Then Return 0
      wText = Left(wText, nMaxCount - 1)
      Dim wBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(wText & Chr(0))
      Marshal.Copy(wBytes, 0, lpString, wBytes.Length)
      Return wText.Length
   End Function

   Private Shared Function SendListViewMessage(ByVal wListView As ListView, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
      If wListView Is Nothing Then Return 0
      Dim wExtended As Integer = If(wListView.GridLines, LVS_EX_GRIDLINES, 0) Or _
         If(wListView.AllowColumnReorder, LVS_EX_HEADERDRAGDROP, 0) Or If(wListView.FullRowSelect, LVS_EX_FULLROWSELECT, 0)
      Select Case wMsg
         Case LVM_SETCOLUMNWIDTH
            wListView.Columns(wParam).Width = lParam
            Return 1
         Case LVM_GETEXTENDEDLISTVIEWSTYLE
            Return wExtended
         Case LVM_SETEXTENDEDLISTVIEWSTYLE
            wListView.GridLines = (lParam And LVS_EX_GRIDLINES) <> 0
            wListView.AllowColumnReorder = (lParam And LVS_EX_HEADERDRAGDROP) <> 0
            wListView.FullRowSelect = (lParam And LVS_EX_FULLROWSELECT) <> 0
            Return wExtended
      End Select
      Return 0
   End Function

   ''' <summary>
   ''' The style kept for the window; on a ListView, LVS_SINGLESEL is Not MultiSelect.
   ''' </summary>
   Private Shared Function GetStyle(ByVal wControl As Control) As Integer
      Dim wStyle As Integer
      _Styles.TryGetValue(wControl.Handle, wStyle)
      Dim wListView As ListView = TryCast(wControl, ListView)
      If wListView IsNot Nothing Then wStyle = (wStyle And Not LVS_SINGLESEL) Or If(wListView.MultiSelect, 0, LVS_SINGLESEL)
      Return wStyle
   End Function

   Private Shared Function SetStyle(ByVal wControl As Control, ByVal wStyle As Integer) As Integer
      SetStyle = GetStyle(wControl)
      _Styles(wControl.Handle) = wStyle
      Dim wListView As ListView = TryCast(wControl, ListView)
      If wListView IsNot Nothing Then wListView.MultiSelect = (wStyle And LVS_SINGLESEL) = 0
   End Function
End Class
