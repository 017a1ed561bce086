''' <summary>
''' Integer enum whose only member, opr, has the value 0.
''' </summary>
Public Enum EnumVehicleOpr
    opr = 0
End Enum
