Namespace GBPlatform
    ''' <summary>
    ''' Weekday indices from 0 for Monday to 6 for Sunday.
    ''' </summary>
    Public Enum EnumGBVideoWakeupDay As Byte
        周一 = 0
        周二 = 1
        周三 = 2
        周四 = 3
        周五 = 4
        周六 = 5
        周日 = 6
    End Enum
End Namespace
