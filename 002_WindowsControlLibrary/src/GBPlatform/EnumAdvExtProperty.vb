Namespace GBPlatform
    ''' <summary>
    ''' Byte IDs 0 to 7 for playback settings such as priority, volume and repeat count.
    ''' </summary>
    Public Enum EnumAdvExtProperty As Byte
        显示优先级 = 0
        最大播时长 = 1
        终端行车通知语音播报音量 = 2
        终端行车通知语音播报语速 = 3
        存储位置 = 4
        触发时是否自动播放TTS = 5
        提示信息播放间隔 = 6
        提示信息播放次数 = 7
    End Enum
End Namespace
