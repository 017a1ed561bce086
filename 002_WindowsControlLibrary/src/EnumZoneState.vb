''' <summary>
''' Byte codes 0 to 2, assigned purely by member order.
''' </summary>
Public Enum EnumZoneState As Byte
    未知
    出区域
    入区域
End Enum
