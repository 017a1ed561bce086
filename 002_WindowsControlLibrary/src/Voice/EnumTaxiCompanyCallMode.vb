Namespace Voice
    ''' <summary>
    ''' Byte-backed, with the single member 默认 at value 0.
    ''' </summary>
    Public Enum EnumTaxiCompanyCallMode As Byte
        默认 = 0
    End Enum
End Namespace
