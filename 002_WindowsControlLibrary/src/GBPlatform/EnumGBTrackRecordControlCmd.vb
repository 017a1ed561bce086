Namespace GBPlatform
    ''' <summary>
    ''' Recorder command bytes for setting driver data, vehicle identity, clock and vehicle factor.
    ''' </summary>
    Public Enum EnumGBTrackRecordControlCmd As Byte
        设置驾驶员代码驾驶证号码 = &H81
        设置记录仪中车辆VIN号车牌号分类 = &H82
        设置记录仪时钟 = &HC2
        设置车辆特征系数 = &HC3
    End Enum
End Namespace
