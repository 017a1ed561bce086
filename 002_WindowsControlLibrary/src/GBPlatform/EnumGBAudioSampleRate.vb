Namespace GBPlatform
    ''' <summary>
    ''' Audio sample rate codes 0 to 3, from 8 kHz to 48 kHz.
    ''' </summary>
    Public Enum EnumGBAudioSampleRate As Byte
        _8kHz = 0
        _22_05kHz = 1
        _44_1kHz = 2
        _48kHz = 3
    End Enum
End Namespace
