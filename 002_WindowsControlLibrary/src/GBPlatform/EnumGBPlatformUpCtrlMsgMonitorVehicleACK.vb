Namespace GBPlatform
    ''' <summary>
    ''' Listening result byte: 0 succeeded, 1 failed.
    ''' </summary>
    Public Enum EnumGBPlatformUpCtrlMsgMonitorVehicleACK As Byte
        监听成功 = 0
        监听失败 = 1
    End Enum
End Namespace
