Namespace GBPlatform
    ''' <summary>
    ''' Link close reason byte: 0 gateway restart, 1 other.
    ''' </summary>
    Public Enum EnumGBUpPlatformCloseLinkeInfom As Byte
        网关重启 = 0
        其他原因 = 1
    End Enum
End Namespace
