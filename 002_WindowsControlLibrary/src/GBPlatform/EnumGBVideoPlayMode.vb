Namespace GBPlatform
    ''' <summary>
    ''' Play control byte: 0 pause, 1 resume, 2 cancel.
    ''' </summary>
    Public Enum EnumGBVideoPlayMode As Byte
        暂停 = 0
        继续 = 1
        取消 = 2
    End Enum
End Namespace
