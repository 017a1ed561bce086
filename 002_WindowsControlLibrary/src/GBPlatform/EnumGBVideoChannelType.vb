Namespace GBPlatform
    ''' <summary>
    ''' Channel content byte: 0 audio and video, 1 audio, 2 video.
    ''' </summary>
    Public Enum EnumGBVideoChannelType As Byte
        音视频 = 0
        音频 = 1
        视频 = 2
    End Enum
End Namespace
