Namespace GBPlatform
    ''' <summary>
    ''' Sample rate codes 0 to 3, separate from EnumGBAudioSampleRate.
    ''' </summary>
    Public Enum EnumSampleRate As Byte
        _8K = 0
        _11K = 1
        _23K = 2
        _32K = 3
    End Enum
End Namespace
