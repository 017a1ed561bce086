Namespace GBPlatform
    ''' <summary>
    ''' Enable state byte: 0 disabled, 1 enabled.
    ''' </summary>
    Public Enum EnumGBEnableState As Byte
        禁用 = 0
        启用 = 1
    End Enum
End Namespace
