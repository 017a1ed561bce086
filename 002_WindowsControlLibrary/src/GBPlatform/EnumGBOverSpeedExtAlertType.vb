Namespace GBPlatform
    ''' <summary>
    ''' Overspeed location type: 0 none, 1 circle, 2 rectangle, 3 polygon, 4 road.
    ''' </summary>
    Public Enum EnumGBOverSpeedExtAlertType As Byte
        无特定位置 = 0
        圆形区域 = 1
        矩形区域 = 2
        多边形区域 = 3
        路段 = 4
    End Enum
End Namespace
