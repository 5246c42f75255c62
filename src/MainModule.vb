' Declares the Windows CE native functions, structure and constants that the program calls through
' coredll: shell execution, unmanaged memory, window messages and styles, idle-timer reset,
' shortcuts and password checks.
Imports System

Module MainModule

    ''' <summary>
    ''' The caller supplies the output byte array and its length, and the number of bytes actually
    ''' written comes back through lpBytesReturned.
    ''' </summary>
    Friend Declare Function KernelIoControl Lib "CoreDll.dll" (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf() As Byte, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Boolean

    ''' <summary>
    ''' The field order and sizes mirror the native SHELLEXECUTEEX layout, so the fields must not be
    ''' reordered. cbSize is expected to hold the structure's byte size, and the pointer fields take
    ''' unmanaged strings, such as buffers from LocalAlloc that are later released with LocalFree.
    ''' </summary>
    Friend Structure SHELLEXECUTEEX
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As IntPtr
        Public lpVerb As IntPtr
        Public lpFile As IntPtr
        Public lpParameters As IntPtr
        Public lpDirectory As IntPtr
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        Public lpClass As IntPtr
        Public hkeyClass As IntPtr
        Public dwHotKey As Integer
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    Friend Declare Function ShellExecuteAPI Lib "coredll.dll" Alias "ShellExecuteEx" (ByRef ex As SHELLEXECUTEEX) As Integer
    Friend Declare Function LocalAlloc Lib "coredll.dll" (ByVal flags As Integer, ByVal size As Integer) As IntPtr
    Friend Declare Sub LocalFree Lib "coredll.dll" (ByVal ptr As IntPtr)

    'Used by ListView
    Friend Declare Function SendMessage Lib "Coredll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Friend Declare Function GetFocus Lib "Coredll" () As IntPtr
    Friend Declare Function GetCapture Lib "Coredll" () As IntPtr
    Friend Declare Function GetWindowLong Lib "coredll" Alias "GetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    Friend Declare Function SetWindowLong Lib "coredll" Alias "SetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Friend Declare Sub SystemIdleTimerReset_API Lib "coredll" Alias "SystemIdleTimerReset" ()

    ''' <summary>
    ''' Index that GetWindowLong and SetWindowLong use to select the window style value.
    ''' </summary>
    Friend Const GWL_STYLE = (-16)
    Friend Const ES_NUMBER = &H2000
    Friend Const WS_SYSMENU = &H80000
    Friend Const WS_MINIMIZEBOX = &H10000
    Friend Const WS_MAXIMIZEBOX = &H20000
    Friend Const WS_CAPTION = &HC00000
    ''' <summary>
    ''' This untyped hex literal evaluates to the Integer -2147483648, which has only the top bit
    ''' set.
    ''' </summary>
    Friend Const WS_POPUP = &H80000000

    Friend Declare Function SHCreateShortcut Lib "Coredll" (ByVal szShortcut As String, ByVal szTarget As String) As Boolean

    Friend Declare Function CheckPassword_API Lib "Coredll" Alias "CheckPassword" (ByVal wPassword As String) As Boolean
End Module
