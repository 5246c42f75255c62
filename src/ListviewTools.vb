' Adjusts ListView controls by sending raw window messages and style bits to their native windows.
' Each method gets the window handle by briefly giving the control mouse capture and reading it
' back with GetCapture. It then sends either column-width messages or a style value that it reads,
' changes and writes back.
Imports System
Imports System.Windows.Forms

Public Class ListviewTools
    Private Const LVM_GETEXTENDEDLISTVIEWSTYLE As Integer = 4096 + 55
    Private Const LVM_SETEXTENDEDLISTVIEWSTYLE As Integer = 4096 + 54
    Private Const LVM_SETCOLUMNWIDTH As Integer = 4126
    Private Const LVS_EX_HEADERDRAGDROP As Integer = &H10
    Private Const LVS_EX_FULLROWSELECT As Integer = &H20
    Private Const LVS_EX_GRIDLINES As Integer = &H1
    Private Const LVS_SINGLESEL As Integer = &H4

    Public Shared Function Autosize(ByVal wLV As ListView) As Boolean
        ' Makes ListView columns header=size.
        Dim myHwnd As IntPtr
        ' Capture is released right away, so the control holds it only long enough to look up the
        ' handle; GetCapture reports the capture window of the calling thread.
        wLV.Capture = True
        myHwnd = GetCapture()
        wLV.Capture = False
        Dim i As Integer
        For i = 0 To wLV.Columns.Count - 1
            SendMessage(myHwnd, LVM_SETCOLUMNWIDTH, i, -2)
        Next
        Return True
    End Function

    Public Shared Function SetGridLines(ByVal wLV As ListView) As Boolean
        Dim myHwnd As IntPtr
        wLV.Capture = True
        myHwnd = GetCapture()
        wLV.Capture = False
        ' The style is read, changed and written back, so every extended style that is already set
        ' stays set and only the grid-line bit is added.
        Dim wStyle As Integer = SendMessage(myHwnd, LVM_GETEXTENDEDLISTVIEWSTYLE, 0, 0)
        wStyle = wStyle Or LVS_EX_GRIDLINES
        SendMessage(myHwnd, LVM_SETEXTENDEDLISTVIEWSTYLE, 0, wStyle)
        Return True
    End Function

    Public Shared Function SetMultiSelect(ByVal wLV As ListView) As Boolean
        Dim myHwnd As IntPtr
        wLV.Capture = True
        myHwnd = GetCapture()
        wLV.Capture = False
        Dim Style As Integer = GetWindowLong(myHwnd, GWL_STYLE)
        Style = Style And Not LVS_SINGLESEL
        SetWindowLong(myHwnd, GWL_STYLE, Style)
        Return True
    End Function

End Class
