Namespace GBPlatform
    ''' <summary>
    ''' Single byte code 0, meaning not a scheduled line; nothing else is defined.
    ''' </summary>
    Public Enum EnumBanLineType As Byte
        非班线 = 0
    End Enum
End Namespace
