' Caches one snapshot of the device's power status in a shared structure. Read refreshes it and
' records when, and every property only reports fields of that cached copy. Callers must call Read
' first, since until then all fields are zero.
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Runtime.InteropServices

#Region "SystemPower Class"
Public Class SystemPower
#Region "API Declarations"
   <StructLayout(LayoutKind.Sequential)> _
   Private Structure SYSTEM_POWER_STATUS_EX
      Dim ACLineStatus As Byte
      Dim BatteryFlag As Byte
      Dim BatteryLifePercent As Byte
      Dim Reserved1 As Byte
      Dim BatteryLifeTime As Integer
      Dim BatteryFullLifeTime As Integer
      Dim Reserved2 As Byte
      Dim BackupBatteryFlag As Byte
      Dim BackupBatteryLifePercent As Byte
      Dim Reserved3 As Byte
      Dim BackupBatteryLifeTime As Integer
      Dim BackupBatteryFullLifeTime As Integer
   End Structure

   Private Declare Function GetSystemPowerStatusEx Lib "coredll.dll" ( _
         ByRef pstatus As SYSTEM_POWER_STATUS_EX, _
         ByVal fUpdate As Boolean) As Boolean
#End Region

#Region "Enum"
   Enum ACLineStatusEnum As Byte
      Offline = 0
      Online = 1
      UnknowStatus = 255
   End Enum

   ''' <summary>
   ''' Values are single bits, so a status such as Charging with High arrives as 9, which no member
   ''' names.
   ''' </summary>
   Enum BatteryFlagEnum As Byte
      High = 1
      Low = 2
      Critical = 4
      Charging = 8
      NoSystemBattery = 128
      UnknowStatus = 255
   End Enum
#End Region

#Region "Properties"
   Private Shared _BatteryInfo As SYSTEM_POWER_STATUS_EX

   Public Shared ReadOnly Property ACLineStatus() As ACLineStatusEnum
      Get
         Return _BatteryInfo.ACLineStatus
      End Get
   End Property
   Public Shared ReadOnly Property BatteryFlag() As BatteryFlagEnum
      Get
         Return _BatteryInfo.BatteryFlag
      End Get
   End Property

   Public Shared ReadOnly Property BatteryLifePercent() As Byte
      Get
         Return _BatteryInfo.BatteryLifePercent
      End Get
   End Property

   Public Shared ReadOnly Property BackupBatteryFlag() As BatteryFlagEnum
      Get
         Return _BatteryInfo.BackupBatteryFlag
      End Get
   End Property

   Public Shared ReadOnly Property BackupBatteryLifePercent() As Byte
      Get
         Return _BatteryInfo.BackupBatteryLifePercent
      End Get
   End Property

   Private Shared _TicksInfos As Long = 0
   Public Shared ReadOnly Property Ticks() As Long
      Get
         Return _TicksInfos
      End Get
   End Property
#End Region

#Region "Methods"
   Public Shared Function Read() As Boolean
      If GetSystemPowerStatusEx(_BatteryInfo, True) Then
         ' Ticks changes only on success, so it tells how old the cached values are; it stays 0 if
         ' no Read has succeeded.
         _TicksInfos = Now.Ticks
         Return True
      Else
         Return False
      End If
   End Function
#End Region
End Class
#End Region
