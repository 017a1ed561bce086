Namespace GBPlatform
    ''' <summary>
    ''' Live stream resolution codes 0 to 6, from QCIF up to 1080P.
    ''' </summary>
    Public Enum EnumGBVideoRealStreamResolution As Byte
        QCIF = 0
        CIF = 1
        WCIF = 2
        D1 = 3
        WD1 = 4
        _720P = 5
        _1080P = 6
    End Enum
End Namespace
