''' <summary>
''' Integer enum whose only member, subCmd, has the value 0.
''' </summary>
Public Enum EnumSleepMode
    subCmd = 0
End Enum
