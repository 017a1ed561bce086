Namespace GBPlatform
    ''' <summary>
    ''' Byte codes 0 to 7 for what triggered a media capture, from a platform command to a
    ''' distance-based photo.
    ''' </summary>
    Public Enum EnumGBMutiMediaEventCode As Byte
        平台下发指令 = 0
        定时动作 = 1
        抢劫报警触发 = 2
        碰撞侧翻报警触发 = 3
        门开拍照 = 4
        门关拍照 = 5
        车门由开变关时速超过20公里 = 6
        定距拍照 = 7
    End Enum
End Namespace
