Namespace GBPlatform
    ''' <summary>
    ''' Close request byte: 0 both, 1 audio only, 2 video only.
    ''' </summary>
    Public Enum EnumGBVideoCloseAVType As Byte
        关闭音视频 = 0
        只关闭音频 = 1
        只关闭视频 = 2
    End Enum
End Namespace
