Namespace GBPlatform
    ''' <summary>
    ''' Playback mode codes 0 to 4, from normal playback to single-frame upload.
    ''' </summary>
    Public Enum EnumGBVideoPlayBackMode As Byte
        正常回放 = 0
        快进回放 = 1
        关键帧快退回放 = 2
        关键帧播放 = 3
        单帧上传 = 4
    End Enum
End Namespace
