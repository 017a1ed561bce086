Namespace GBPlatform
    ''' <summary>
    ''' Byte indices 0 to 6 for video-related alarms such as signal loss, storage faults and
    ''' passenger overload.
    ''' </summary>
    Public Enum EnumGBVideoAlert As Byte
        视频信号丢失报警 = 0
        视频信号遮挡报警 = 1
        存储单元故障报警 = 2
        其它视频设备故障报警 = 3
        客车超员报警 = 4
        异常驾驶行为报警 = 5
        特殊报警录像达到存储阈值报警 = 6
    End Enum
End Namespace
