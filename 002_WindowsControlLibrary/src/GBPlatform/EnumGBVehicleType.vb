Namespace GBPlatform
    ''' <summary>
    ''' Integer vehicle type codes; only 0 unknown and 90 other are defined.
    ''' </summary>
    Public Enum EnumGBVehicleType
        未知 = 0
        其他车辆 = 90
    End Enum
End Namespace
