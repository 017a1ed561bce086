Namespace GBPlatform
    ''' <summary>
    ''' ACC state as a byte: 0 off, 1 on.
    ''' </summary>
    Public Enum EnumGBACCStatus As Byte
        关 = 0
        开 = 1
    End Enum
End Namespace
