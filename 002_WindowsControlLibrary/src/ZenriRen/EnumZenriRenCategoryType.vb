' Defines 未知 as 0, the value any unset variable of this type holds.
Namespace ZenriRen
Public Enum EnumZenriRenCategoryType
    未知 = 0
End Enum
End Namespace
