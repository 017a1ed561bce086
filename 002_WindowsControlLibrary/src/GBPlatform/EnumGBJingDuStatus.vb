Namespace GBPlatform
    ''' <summary>
    ''' Longitude hemisphere byte: 0 east, 1 west.
    ''' </summary>
    Public Enum EnumGBJingDuStatus As Byte
        东经 = 0
        西经 = 1
    End Enum
End Namespace
