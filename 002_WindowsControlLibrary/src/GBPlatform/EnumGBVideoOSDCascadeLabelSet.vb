Namespace GBPlatform
    ''' <summary>
    ''' Byte indices 0 to 6 for on-screen overlay items such as time, plate and speed.
    ''' </summary>
    Public Enum EnumGBVideoOSDCascadeLabelSet As Byte
        日期和时间 = 0
        车牌号码 = 1
        逻辑通道号 = 2
        经纬度 = 3
        行驶记录速度 = 4
        卫星定位速度 = 5
        连续驾驶时间 = 6
    End Enum
End Namespace
