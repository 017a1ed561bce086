Namespace GBPlatform
    ''' <summary>
    ''' Intercom switch byte: 0 close, 1 open.
    ''' </summary>
    Public Enum EnumVoiceOpenCloseMode As Byte
        关闭 = 0
        打开 = 1
    End Enum
End Namespace
