Namespace GBPlatform
    ''' <summary>
    ''' Photo reply codes 0 to 5, plus 9 for a wrong plate number.
    ''' </summary>
    Public Enum EnumGBUpPlatformPhotoRspFlag As Byte
        不支持拍照 = 0
        完成拍照 = 1
        完成拍照照片数据稍后传送 = 2
        未拍照不在线 = 3
        未拍照无法使用指定镜头 = 4
        未拍照其他原因 = 5
        车牌号码错误 = 9
    End Enum
End Namespace
