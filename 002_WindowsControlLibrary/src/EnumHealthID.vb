''' <summary>
''' Byte enum with one member, valued 0.
''' </summary>
Public Enum EnumHealthID As Byte
    未知 = 0
End Enum
