Namespace GBPlatform
    ''' <summary>
    ''' Stream filter: 0 all, 1 main, 2 sub, unlike EnumGBVideoCodeStreamType.
    ''' </summary>
    Public Enum EnumGBVideoResourceCodeStreamType As Byte
        所有码流 = 0
        主码流 = 1
        子码流 = 2
    End Enum
End Namespace
