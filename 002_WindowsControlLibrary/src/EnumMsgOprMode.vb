''' <summary>
''' Byte enum whose single member, action, has the value 0.
''' </summary>
Public Enum EnumMsgOprMode As Byte
    action = 0
End Enum
