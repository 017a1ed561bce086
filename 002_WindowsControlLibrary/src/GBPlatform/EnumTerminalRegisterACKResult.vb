Namespace GBPlatform
    ''' <summary>
    ''' Registration reply: 0 success, 1 to 4 vehicle or terminal conflicts and unknowns.
    ''' </summary>
    Public Enum EnumTerminalRegisterACKResult As Byte
        成功 = 0
        车辆已被注册 = 1
        数据库中无该车辆 = 2
        终端已被注册 = 3
        数据库中无该终端 = 4
    End Enum
End Namespace
