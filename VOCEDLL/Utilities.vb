' Reads the battery charge percentage by having the Windows CE power API fill a PowerStatus record
' and returning one field of it.
Imports System.Runtime.InteropServices

Module Utilities
    ''' <summary>
    ''' Sequential layout keeps the fields in declared order, so the native call writes each value
    ''' into the matching member; Byte fields are one byte and Integer fields 32 bits.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
   Friend Structure PowerStatus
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
        Dim BatteryVoltage As Integer
        Dim BatteryCurrent As Integer
        Dim BatteryAverageCurrent As Integer
        Dim BatteryAverageInterval As Integer
        Dim BatterymAHourConsumed As Integer
        Dim BatteryTemperature As Integer
        Dim BackupBatteryVoltage As Integer
        Dim BatteryChemistry As Byte
    End Structure

    Private Declare Function GetSystemPowerStatusEx2 Lib "coredll.dll" (ByRef pwrSt As PowerStatus, ByVal len As Integer, ByVal update As Boolean) As Integer

    Friend Function GetBatteryLevel() As Integer
        Dim ps As New PowerStatus

        ' Marshal.SizeOf(ps) tells the callee how large the record is, and True asks for freshly
        ' read values.
        GetSystemPowerStatusEx2(ps, Marshal.SizeOf(ps), True)
        ' The byte is widened to Integer, so the result lies in 0 to 255.
        Return ps.BatteryLifePercent
    End Function

End Module
