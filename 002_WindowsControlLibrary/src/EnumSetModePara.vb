''' <summary>
''' Byte codes 0 to 2, each value set explicitly.
''' </summary>
Public Enum EnumSetModePara As Byte
    查询 = 0
    设置或打开 = 1
    取消或清零或关闭 = 2
End Enum
