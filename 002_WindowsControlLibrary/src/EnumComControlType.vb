''' <summary>
''' Integer enum whose only member, comControlType, has the value 0.
''' </summary>
Public Enum EnumComControlType
    comControlType = 0
End Enum
