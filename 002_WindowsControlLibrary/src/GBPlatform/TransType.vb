Namespace GBPlatform
    ''' <summary>
    ''' Transport kind byte: 0 road passenger transport, 1 road freight.
    ''' </summary>
    Public Enum TransType As Byte
        道路旅客运输 = 0
        道路货物运输 = 1
    End Enum
End Namespace
