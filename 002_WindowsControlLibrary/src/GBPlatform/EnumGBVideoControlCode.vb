Namespace GBPlatform
    ''' <summary>
    ''' Live stream control codes 0 to 4: close, switch stream, pause, resume, end intercom.
    ''' </summary>
    Public Enum EnumGBVideoControlCode As Byte
        关闭音视频传输 = 0
        切换码流 = 1
        暂停发送 = 2
        恢复发送 = 3
        关闭双向对讲 = 4
    End Enum
End Namespace
