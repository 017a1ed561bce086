''' <summary>
''' Four integer format codes, 0 to 3, each set explicitly.
''' </summary>
Public Enum EnumTransDataFormat
    HexString = 0
    binary = 1
    HexStringAscii = 2
    Utf8String = 3
End Enum
