Namespace GBPlatform
    ''' <summary>
    ''' Connection state byte: 0 not connected, 1 connected.
    ''' </summary>
    Public Enum EnumGBIsConnect As Byte
        未连接 = 0
        连接 = 1
    End Enum
End Namespace
