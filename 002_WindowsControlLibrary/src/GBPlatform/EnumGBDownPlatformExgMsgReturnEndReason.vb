Namespace GBPlatform
    ''' <summary>
    ''' Reason codes 0 to 4 for ending a vehicle's position data exchange.
    ''' </summary>
    Public Enum EnumGBDownPlatformExgMsgReturnEndReason As Byte
        车辆离开指定区域 = 0
        人工停止交换 = 1
        紧急监控完成 = 2
        车辆已经注销 = 3
        其他原因 = 4
    End Enum
End Namespace
