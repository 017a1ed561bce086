''' <summary>
''' Integer enum whose only member, Arrow, has the value 0.
''' </summary>
Public Enum EnumCursorType
    Arrow = 0
End Enum
