''' <summary>
''' Byte codes 0 to 2, each value set explicitly.
''' </summary>
Public Enum EnumTaxiFeiType As Byte
    人工 = 0
    Call台 = 1
    all = 2
End Enum
