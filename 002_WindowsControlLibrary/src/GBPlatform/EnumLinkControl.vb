Namespace GBPlatform
    ''' <summary>
    ''' Link control byte; only 0, normal tracking, is defined.
    ''' </summary>
    Public Enum EnumLinkControl As Byte
        正常跟踪状态 = 0
    End Enum
End Namespace
