''' <summary>
''' Three integer mode codes: 0, 1 and 2, set explicitly.
''' </summary>
Public Enum EnumCmdCorrectTimeMode
    查询或校准时间 = 0
    设置个性化时间 = 1
    设置工作模式 = 2
End Enum
