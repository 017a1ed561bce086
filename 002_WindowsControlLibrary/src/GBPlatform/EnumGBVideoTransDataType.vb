Namespace GBPlatform
    ''' <summary>
    ''' Transfer type codes 0 to 5: audio-video, video, intercom, listening, broadcast,
    ''' pass-through.
    ''' </summary>
    Public Enum EnumGBVideoTransDataType As Byte
        音视频 = 0
        视频 = 1
        双向对讲 = 2
        监听 = 3
        中心广播 = 4
        透传 = 5
    End Enum
End Namespace
