Namespace GBPlatform
    ''' <summary>
    ''' Media format codes 0 to 4: JPEG, TIF, MP3, WAV, WMV.
    ''' </summary>
    Public Enum EnumGBMultiMediaFormatCode As Byte
        JPEG = 0
        TIF = 1
        MP3 = 2
        WAV = 3
        WMV = 4
    End Enum
End Namespace
