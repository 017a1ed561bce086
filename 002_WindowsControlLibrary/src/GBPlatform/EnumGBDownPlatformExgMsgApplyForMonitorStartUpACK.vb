Namespace GBPlatform
    ''' <summary>
    ''' Reply to a monitoring request: 0 granted, 1 no vehicle data, 2 bad period, 3 other.
    ''' </summary>
    Public Enum EnumGBDownPlatformExgMsgApplyForMonitorStartUpACK As Byte
        申请成功 = 0
        上级平台没有该车数据 = 1
        申请时间段错误 = 2
        其他 = 3
    End Enum
End Namespace
