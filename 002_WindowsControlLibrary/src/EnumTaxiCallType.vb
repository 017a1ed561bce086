''' <summary>
''' Byte codes 0 and 1, the second assigned by order.
''' </summary>
Public Enum EnumTaxiCallType As Byte
    及时叫车 = 0
    预约叫车
End Enum
