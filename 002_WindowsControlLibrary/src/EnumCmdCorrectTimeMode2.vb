''' <summary>
''' Byte enum whose single member, subMode, has the value 0.
''' </summary>
Public Enum EnumCmdCorrectTimeMode2 As Byte
    subMode = 0
End Enum
