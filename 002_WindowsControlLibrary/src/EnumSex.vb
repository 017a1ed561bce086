''' <summary>
''' Integer enum with one member, valued 0.
''' </summary>
Public Enum EnumSex
    男 = 0
End Enum
