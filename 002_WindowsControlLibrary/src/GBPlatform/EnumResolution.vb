Namespace GBPlatform
    ''' <summary>
    ''' Camera resolution codes 1 to 8; the numbering does not follow image size, e.g. 176x144 is 5.
    ''' </summary>
    Public Enum EnumResolution As Byte
        _320x240 = 1
        _640x480 = 2
        _800x600 = 3
        _1024x768 = 4
        _176x144 = 5
        _352x288 = 6
        _704x288 = 7
        _704x576 = 8
    End Enum
End Namespace
