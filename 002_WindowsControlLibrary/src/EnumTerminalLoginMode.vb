''' <summary>
''' Three integer codes, 0 to 2, each set explicitly.
''' </summary>
Public Enum EnumTerminalLoginMode
    断电后登录 = 0
    定位更新 = 1
    普通通知 = 2
End Enum
