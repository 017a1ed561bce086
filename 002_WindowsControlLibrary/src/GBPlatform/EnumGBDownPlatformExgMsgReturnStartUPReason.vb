Namespace GBPlatform
    ''' <summary>
    ''' Reason codes 0 to 3 for starting a vehicle's position data exchange.
    ''' </summary>
    Public Enum EnumGBDownPlatformExgMsgReturnStartUPReason As Byte
        车辆进入指定区域 = 0
        人工指定交换 = 1
        应急状态下车辆定位信息回传 = 2
        其他原因 = 3
    End Enum
End Namespace
