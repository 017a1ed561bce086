Namespace GBPlatform
    ''' <summary>
    ''' Sub-command result byte: 0 success, 1 failure.
    ''' </summary>
    Public Enum EnumVoiceSubCmdResult As Byte
        成功 = 0
        失败 = 1
    End Enum
End Namespace
