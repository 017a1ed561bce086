''' <summary>
''' Byte codes 0 to 3, each value set explicitly.
''' </summary>
Public Enum EnumIsPowerOn As Byte
    熄火 = 0
    点火 = 1
    否 = 2
    未知 = 3
End Enum
