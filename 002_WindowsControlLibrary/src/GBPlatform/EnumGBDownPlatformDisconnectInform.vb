Namespace GBPlatform
    ''' <summary>
    ''' Reason codes 0 to 2 for disconnecting the secondary link.
    ''' </summary>
    Public Enum EnumGBDownPlatformDisconnectInform As Byte
        从链路断开后请主链路主动连接从链路 = 0
        报错断开从链路 = 1
        其他原因断开从链路 = 2
    End Enum
End Namespace
