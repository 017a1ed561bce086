Namespace GaoDe
''' <summary>
''' Two-member enum with explicit values 无 = 0 and 有 = 1, so 无 is its default.
''' </summary>
Public Enum EnumAddrResult
    无 = 0
    有 = 1
End Enum
End Namespace
