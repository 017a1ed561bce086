Namespace GBPlatform
    ''' <summary>
    ''' Login result codes: 0 success, 1 to 7 failures, including a bad IP, access code, password or
    ''' VERIFYCODE.
    ''' </summary>
    Public Enum EnumGBUpPlatformLinkConnectStatus As Byte
        成功 = 0
        IP地址不正确 = 1
        接入码不正确 = 2
        用户没有注册 = 3
        密码错误 = 4
        资源紧张 = 5
        其他 = 6
        VERIFYCODE错 = 7
    End Enum
End Namespace
