Namespace GBPlatform
    ''' <summary>
    ''' Pan-tilt direction byte: 0 stop, 1 to 4 up, down, left, right.
    ''' </summary>
    Public Enum EnumGBAVPTZDirection As Byte
        停止 = 0
        上 = 1
        下 = 2
        左 = 3
        右 = 4
    End Enum
End Namespace
