''' <summary>
''' Integer codes 0 and 3; no members exist for 1 or 2.
''' </summary>
Public Enum EnumCarColor
    未知 = 0
    黑色 = 3
End Enum
