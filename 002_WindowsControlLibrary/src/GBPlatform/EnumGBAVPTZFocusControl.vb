Namespace GBPlatform
    ''' <summary>
    ''' Focus adjustment byte: 0 increase, 1 decrease.
    ''' </summary>
    Public Enum EnumGBAVPTZFocusControl As Byte
        调大 = 0
        调小 = 1
    End Enum
End Namespace
