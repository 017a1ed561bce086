Namespace GBPlatform
    ''' <summary>
    ''' Resource filter: 0 audio-video, 1 audio, 2 video, 3 video or audio-video.
    ''' </summary>
    Public Enum EnumGBVideoResourceType As Byte
        音视频 = 0
        音频 = 1
        视频 = 2
        视频或音视频 = 3
    End Enum
End Namespace
