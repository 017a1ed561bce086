Namespace GBPlatform
    ''' <summary>
    ''' Byte IDs 0 to 3: cell positioning, rear camera, two voltage readings.
    ''' </summary>
    Public Enum EnumF3ExtInfoElementID As Byte
        外设基站定位定义 = 0
        外设_后视摄像头 = 1
        外设电压 = 2
        外设_第二路电压 = 3
    End Enum
End Namespace
