' Byte-backed enum whose only member, 所有角色, is 0, so an unassigned value equals it.
Namespace ZenriRen
Public Enum EnumZenriRenUserRole As Byte
    所有角色 = 0
End Enum
End Namespace
