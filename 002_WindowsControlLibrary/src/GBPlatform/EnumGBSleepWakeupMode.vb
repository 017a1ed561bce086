Namespace GBPlatform
    ''' <summary>
    ''' Wakeup mode byte: 0 conditional, 1 timed, 2 manual.
    ''' </summary>
    Public Enum EnumGBSleepWakeupMode As Byte
        条件唤醒 = 0
        定时唤醒 = 1
        手动唤醒 = 2
    End Enum
End Namespace
