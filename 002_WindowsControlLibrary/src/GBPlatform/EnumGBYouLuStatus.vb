Namespace GBPlatform
    ''' <summary>
    ''' Fuel circuit state byte: 0 normal, 1 cut off.
    ''' </summary>
    Public Enum EnumGBYouLuStatus As Byte
        车辆油路正常 = 0
        车辆油路断开 = 1
    End Enum
End Namespace
