Namespace GBPlatform
    ''' <summary>
    ''' Latitude hemisphere byte: 0 north, 1 south.
    ''' </summary>
    Public Enum EnumGBWeiduStatus As Byte
        北纬 = 0
        南纬 = 1
    End Enum
End Namespace
