Namespace GBPlatform
    ''' <summary>
    ''' Reply to a history position request: 0 and 1 success, 2 to 4 failure.
    ''' </summary>
    Public Enum EnumGBDownPlatformExgMsgApplyHISGNSSDATAACK As Byte
        成功上级平台即刻补发 = 0
        成功上级平台择机补发 = 1
        失败上级平台无对应申请的定位数据 = 2
        失败申请内容不正确 = 3
        其他原因 = 4
    End Enum
End Namespace
