' Wraps two coredll power calls: ResetIdle restarts the system idle timer, and GetPowerStatus
' fills a SYSTEM_POWER_STATUS snapshot.
Imports System.Runtime.InteropServices

Namespace Util

Public Class Power
    Public Shared Sub ResetIdle()
        SystemIdleTimerReset()
    End Sub

    Public Shared Function GetPowerStatus() As SYSTEM_POWER_STATUS
        Dim SPC As SYSTEM_POWER_STATUS

        SPC = New SYSTEM_POWER_STATUS
        ' True asks for freshly read values rather than cached ones. The call's result is ignored,
        ' so a failed call is not reported to the caller.
        GetSystemPowerStatusEx(SPC, True)
        Return SPC
    End Function

    ''' <summary>
    ''' Sequential layout means field order and sizes must match the native structure byte for byte,
    ''' so fields must not be reordered or retyped.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SYSTEM_POWER_STATUS
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryPercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Int32
        Public BatteryFullTime As Int32
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryPercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Int32
        Public BackupBatteryFullTime As Int32
    End Structure

    <DllImport("coredll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Sub SystemIdleTimerReset()
    End Sub

    <DllImport("coredll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function GetSystemPowerStatusEx(ByRef lpSystemPowerStatus As SYSTEM_POWER_STATUS, ByVal fUpdate As Boolean) As Int32
    End Function
End Class

End Namespace
