''' <summary>
''' Integer enum whose only member, cmd, has the value 0.
''' </summary>
Public Enum EnumCmdCutMode
    cmd = 0
End Enum
