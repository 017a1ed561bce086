Namespace GBPlatform
    ''' <summary>
    ''' Live video request result: 0 success, 1 to 5 failure or session-end cases.
    ''' </summary>
    Public Enum EnumGBVideoRealVideoReqResult As Byte
        成功 = 0
        失败 = 1
        不支持 = 2
        会话结束 = 3
        时效口令错误 = 4
        不满足跨域条件 = 5
    End Enum
End Namespace
