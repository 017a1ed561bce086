Namespace GBPlatform
    ''' <summary>
    ''' Frame type codes: 0 to 2 for I, P and B frames, 4 for pass-through.
    ''' </summary>
    Public Enum EnumGBVideoDataType As Byte
        视频I帧 = 0
        视频P帧 = 1
        视频B帧 = 2
        透传数据 = 4
    End Enum
End Namespace
