''' <summary>
''' Byte codes 0 to 2; ClassGBPositionStatus packs them into one or two bits.
''' </summary>
Public Enum EnumLoadOnState As Byte
    反转 = 0
    满载 = 1
    重车 = 2
End Enum
