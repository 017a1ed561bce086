Namespace GBPlatform
    ''' <summary>
    ''' Playback control codes 0 to 6: start, pause, stop, fast forward, rewind, drag, keyframe.
    ''' </summary>
    Public Enum EnumGBVideoPlayBackControl As Byte
        开始回放 = 0
        暂停回放 = 1
        结束回放 = 2
        快进回放 = 3
        关键帧快退回放 = 4
        拖动回放 = 5
        关键帧播放 = 6
    End Enum
End Namespace
