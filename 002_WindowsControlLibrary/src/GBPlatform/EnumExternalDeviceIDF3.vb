Namespace GBPlatform
    ''' <summary>
    ''' Byte IDs 0 to 8 for external devices: cell positioning, load sensors, and fuel consumption
    ''' and level sensors.
    ''' </summary>
    Public Enum EnumExternalDeviceIDF3 As Byte
        基站定位 = 0
        载重传感器 = 1
        载重传感器1 = 2
        载重传感器2 = 3
        载重传感器3 = 4
        双油耗传感器 = 5
        油耗传感器 = 6
        油位传感器 = 7
        双油位传感器 = 8
    End Enum
End Namespace
