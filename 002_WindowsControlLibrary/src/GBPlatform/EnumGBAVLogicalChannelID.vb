Namespace GBPlatform
    ''' <summary>
    ''' Logical channel IDs; only channel 1, the driver channel, is defined.
    ''' </summary>
    Public Enum EnumGBAVLogicalChannelID As Byte
        驾驶员 = 1
    End Enum
End Namespace
