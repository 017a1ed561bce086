''' <summary>
''' Integer enum whose only member, vehicle, has the value 0.
''' </summary>
Public Enum EnumCheckedNodeType
    vehicle = 0
End Enum
