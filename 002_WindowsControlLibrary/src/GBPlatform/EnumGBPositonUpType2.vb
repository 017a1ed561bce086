Namespace GBPlatform
    ''' <summary>
    ''' UInteger report basis: 0 ACC state, 1 login and ACC state.
    ''' </summary>
    Public Enum EnumGBPositonUpType2 As UInteger
        根据ACC状态 = 0
        根据登录状态和ACC状态 = 1
    End Enum
End Namespace
