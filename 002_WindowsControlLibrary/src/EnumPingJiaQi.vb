''' <summary>
''' Byte codes 0 to 3, each value set explicitly.
''' </summary>
Public Enum EnumPingJiaQi As Byte
    未评价 = 0
    满意 = 1
    一般 = 2
    不满意 = 3
End Enum
