Namespace GBPlatform
    ''' <summary>
    ''' Upgrade target IDs: 0 terminal, 0x0C card reader, 0x34 satellite module.
    ''' </summary>
    Public Enum EnumUpdateModule As Byte
        终端 = 0
        道路运输证IC卡读卡器 = &HC
        北斗卫星定位模块 = &H34
    End Enum
End Namespace
