Namespace GBPlatform
    ''' <summary>
    ''' Connect reply: 0 success, 1 VERIFYCODE error, 2 resources busy, 3 other.
    ''' </summary>
    Public Enum EnumGBDownPlatformConnectRsp As Byte
        成功 = 0
        VERIFYCODE错误 = 1
        资源紧张 = 2
        其他 = 3
    End Enum
End Namespace
