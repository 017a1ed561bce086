Namespace GBPlatform
    ''' <summary>
    ''' Vehicle circuit state: 0 normal, 1 disconnected.
    ''' </summary>
    Public Enum EnumGBDianLuStatus As Byte
        车辆电路正常 = 0
        车辆电路断开 = 1
    End Enum
End Namespace
