Namespace GBPlatform
    ''' <summary>
    ''' Wakeup trigger: 0 emergency alarm, 1 collision or rollover, 2 door open.
    ''' </summary>
    Public Enum EnumGBVideoWakeupType As Byte
        紧急报警 = 0
        碰撞侧翻报警 = 1
        车辆开门 = 2
    End Enum
End Namespace
