Namespace GBPlatform
    ''' <summary>
    ''' Bitrate mode codes: 0 constant, 1 variable, 2 average.
    ''' </summary>
    Public Enum EnumGBVideoRealStreamEncodeMode As Byte
        CBR固定码率 = 0
        VBR可变码率 = 1
        ABR平均码率 = 2
    End Enum
End Namespace
