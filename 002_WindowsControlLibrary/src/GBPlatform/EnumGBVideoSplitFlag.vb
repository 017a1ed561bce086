Namespace GBPlatform
    ''' <summary>
    ''' Packet position: 0 atomic, 1 first, 2 last, 3 middle.
    ''' </summary>
    Public Enum EnumGBVideoSplitFlag As Byte
        原子包 = 0
        分包第一个包 = 1
        分包最后一个包 = 2
        分包中间包 = 3
    End Enum
End Namespace
