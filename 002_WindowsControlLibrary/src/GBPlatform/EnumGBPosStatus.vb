Namespace GBPlatform
    ''' <summary>
    ''' Positioning state byte: 0 no fix, 1 fixed.
    ''' </summary>
    Public Enum EnumGBPosStatus As Byte
        未定位 = 0
        已定位 = 1
    End Enum
End Namespace
