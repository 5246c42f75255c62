' Registers a Windows CE application to be launched either when a system event occurs or at a
' given date and time. Both shared methods reject an empty application path before calling
' coredll. The time variant copies a Date into the native SYSTEMTIME layout field by field.
Imports System


Public Class Notify
    Private Declare Function CeRunAppAtTime Lib "coredll" (ByVal AppName As String, ByRef s As SYSTEMTIME) As Boolean
    Private Declare Function CeRunAppAtEvent Lib "coredll" (ByVal AppName As String, ByVal lWhichEvent As Integer) As Boolean
    ''' <summary>
    ''' Eight 16-bit fields in the native SYSTEMTIME order; day-of-week and milliseconds are never
    ''' filled here and stay zero.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    ' Events
    Public Enum NotifyEventsEnum
        None = NOTIFICATION_EVENT_NONE
        TimeChange = NOTIFICATION_EVENT_TIME_CHANGE
        SyncEnd = NOTIFICATION_EVENT_SYNC_END
        WakeUp = NOTIFICATION_EVENT_WAKEUP
    End Enum
    Private Const NOTIFICATION_EVENT_NONE As Integer = &H0
    Private Const NOTIFICATION_EVENT_TIME_CHANGE As Integer = &H1
    Private Const NOTIFICATION_EVENT_SYNC_END As Integer = &H2
    Private Const NOTIFICATION_EVENT_WAKEUP As Integer = &HB

    Public Shared Function RunAppAtEvent(ByVal wApplication As String, ByVal wEvent As NotifyEventsEnum) As Boolean
        ' In Visual Basic a Nothing string also compares equal to an empty string, so it returns
        ' False as well.
        If wApplication = "" Then Return False
        Return CeRunAppAtEvent(wApplication, wEvent)
    End Function

    Public Shared Function RunAppAtTime(ByVal wApplication As String, ByVal wDateTime As Date) As Boolean
        If wApplication = "" Then Return False
        ' A Date left unset passes an all-zero SYSTEMTIME instead of a real time.
        If wDateTime = Nothing Then
            Dim wSystemTime As New SYSTEMTIME
            Return CeRunAppAtTime(wApplication, wSystemTime)
        Else
            Dim wSystemTime As New SYSTEMTIME
            wSystemTime.wYear = wDateTime.Year
            wSystemTime.wMonth = wDateTime.Month
            wSystemTime.wDay = wDateTime.Day
            wSystemTime.wHour = wDateTime.Hour
            wSystemTime.wMinute = wDateTime.Minute
            wSystemTime.wSecond = wDateTime.Second
            Return CeRunAppAtTime(wApplication, wSystemTime)
        End If
    End Function

End Class
