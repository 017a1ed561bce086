''' <summary>
''' Byte codes 0 and 1, the second assigned by order.
''' </summary>
Public Enum EnumSensorType As Byte
    一路油量传感器 = 0
    所有油量传感器
End Enum
