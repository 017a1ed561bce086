Namespace GBPlatform
    ''' <summary>
    ''' Reply to a monitoring cancel request: 0 cancelled, 1 no such request, 2 other.
    ''' </summary>
    Public Enum EnumGBDownPlatformExgMsgApplyForMonitorEndACK As Byte
        取消申请成功 = 0
        之前没有对应申请信息 = 1
        其他 = 2
    End Enum
End Namespace
