''' <summary>
''' Byte codes 0 to 8, assigned by member order after 0.
''' </summary>
Public Enum EnumExternalDeviceIDF3 As Byte
    基站定位 = 0
    载重传感器
    载重传感器1
    载重传感器2
    载重传感器3
    油耗传感器
    油位传感器
    双油耗传感器
    双油位传感器
End Enum
