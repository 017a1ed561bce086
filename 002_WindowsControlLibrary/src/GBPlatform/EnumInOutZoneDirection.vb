Namespace GBPlatform
    ''' <summary>
    ''' Zone crossing direction byte: 0 entering, 1 leaving.
    ''' </summary>
    Public Enum EnumInOutZoneDirection As Byte
        进 = 0
        出 = 1
    End Enum
End Namespace
