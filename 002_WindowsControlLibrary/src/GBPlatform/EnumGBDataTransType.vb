Namespace GBPlatform
    ''' <summary>
    ''' Byte types of pass-through data, including serial ports 1 and 2 and user-defined data.
    ''' </summary>
    Public Enum EnumGBDataTransType As Byte
        GNSS模块详细定位数据 = 0
        道路运输证IC卡信息 = &HB
        串口1透传 = &H41
        串口2透传 = &H42
        用户自定义透传 = &HF0
    End Enum
End Namespace
