''' <summary>
''' Integer enum whose only member, transDataMode, has the value 0.
''' </summary>
Public Enum EnumTransDataMode
    transDataMode = 0
End Enum
