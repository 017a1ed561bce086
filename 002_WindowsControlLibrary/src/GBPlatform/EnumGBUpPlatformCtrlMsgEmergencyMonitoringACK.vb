Namespace GBPlatform
    ''' <summary>
    ''' Emergency monitoring reply: 0 received, 1 no such vehicle, 2 other failure.
    ''' </summary>
    Public Enum EnumGBUpPlatformCtrlMsgEmergencyMonitoringACK As Byte
        车载终端成功收到该命令 = 0
        无该车辆 = 1
        其他原因失败 = 2
    End Enum
End Namespace
