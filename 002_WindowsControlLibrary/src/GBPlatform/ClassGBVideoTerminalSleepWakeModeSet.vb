' Packs the terminal sleep/wake settings into a fixed 20-byte message. It writes three one-byte
' values from the mode, wake type and wake-day objects, then the bytes of the hour settings from
' offset 3.
Namespace GBPlatform
Public Class ClassGBVideoTerminalSleepWakeModeSet
    Public Property sleepWakeupMode As ClassGBVideoSleepWakeupMode = New ClassGBVideoSleepWakeupMode()   ' 休眠/唤醒模式设置
    Public Property wakeUpType As ClassGBVideoWakeupTypeSet = New ClassGBVideoWakeupTypeSet()    ' 自动唤醒方式
    Public Property wakeUpDaySet As ClassGBVideoWakeupDaySet = New ClassGBVideoWakeupDaySet()  ' 自动唤醒周期(天设置)
    Public Property wakeupHourSet As ClassGBVideoWakeUpHourParaSet = New ClassGBVideoWakeUpHourParaSet()   ' 自动唤醒时间(小时分钟设置)

    Public Function ToBytes() As Byte()
        Dim bytes(0 To 19) As Byte
        Dim index As Int32 = 0

        bytes(index) = sleepWakeupMode.ToByte()
        index += 1
        bytes(index) = wakeUpType.ToByte()
        index += 1
        bytes(index) = wakeUpDaySet.ToByte()
        index += 1
        ' Array.Copy throws if the hour settings yield more than 17 bytes; unfilled trailing bytes
        ' stay zero.
        Dim tmpBytes() As Byte = wakeupHourSet.ToBytes()
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length
        Return bytes
    End Function
End Class
End Namespace
