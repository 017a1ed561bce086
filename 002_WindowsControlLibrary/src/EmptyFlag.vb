''' <summary>
''' Byte enum whose single member, Empty, has the value zero.
''' </summary>
Public Enum EmptyFlag As Byte
    Empty = 0
End Enum
