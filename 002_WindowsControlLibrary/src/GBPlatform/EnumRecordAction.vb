Namespace GBPlatform
    ''' <summary>
    ''' Recording command byte: 0 stop, 1 start.
    ''' </summary>
    Public Enum EnumRecordAction As Byte
        停止录音 = 0
        开始录音 = 1
    End Enum
End Namespace
