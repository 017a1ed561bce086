Namespace GBPlatform
    ''' <summary>
    ''' Coordinate encryption state: 0 not encrypted, 1 encrypted.
    ''' </summary>
    Public Enum EnumGBJingWeiEncryptStatus As Byte
        经纬度未加密 = 0
        经纬度已加密 = 1
    End Enum
End Namespace
