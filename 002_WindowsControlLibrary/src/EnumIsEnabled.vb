''' <summary>
''' Two integer codes, 0 and 1, set explicitly.
''' </summary>
Public Enum EnumIsEnabled
    禁用 = 0
    启用 = 1
End Enum
