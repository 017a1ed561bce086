''' <summary>
''' Integer enum with a single member, valued 0.
''' </summary>
Public Enum EnumCarTypeCn
    通用车 = 0
End Enum
