Namespace GBPlatform
    ''' <summary>
    ''' Stream selector byte: 0 main stream, 1 sub stream.
    ''' </summary>
    Public Enum EnumGBVideoCodeStreamType As Byte
        主码流 = 0
        子码流 = 1
    End Enum
End Namespace
