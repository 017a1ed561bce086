Namespace GBPlatform
    ''' <summary>
    ''' Yes/no byte: 0 no, 1 yes.
    ''' </summary>
    Public Enum EnumGBIsBitAlert As Byte
        否 = 0
        是 = 1
    End Enum
End Namespace
