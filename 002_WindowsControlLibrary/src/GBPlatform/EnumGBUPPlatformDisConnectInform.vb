Namespace GBPlatform
    ''' <summary>
    ''' Disconnect notice reason: 0 main link broken, 1 other.
    ''' </summary>
    Public Enum EnumGBUPPlatformDisConnectInform As Byte
        主链路断开 = 0
        其他原因 = 1
    End Enum
End Namespace
