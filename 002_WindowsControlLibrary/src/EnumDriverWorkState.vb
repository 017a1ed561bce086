''' <summary>
''' Byte codes 1 to 3; no member has the default value 0.
''' </summary>
Public Enum EnumDriverWorkState As Byte
    登签 = 1
    退签 = 2
    身份上报 = 3
End Enum
