''' <summary>
''' Byte result codes 0 to 4, each value set explicitly.
''' </summary>
Public Enum EnumACKResult As Byte
    成功_确认 = 0
    失败 = 1
    消息有误 = 2
    AllTime = 3
    Mounth = 4
End Enum
