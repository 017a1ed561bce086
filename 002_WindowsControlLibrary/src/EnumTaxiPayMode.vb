''' <summary>
''' Byte enum with a single member, valued 0.
''' </summary>
Public Enum EnumTaxiPayMode As Byte
    现金交易 = 0
End Enum
