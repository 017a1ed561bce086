''' <summary>
''' Integer enum whose only member, mode, has the value 0.
''' </summary>
Public Enum EnumDistanceMode
    mode = 0
End Enum
