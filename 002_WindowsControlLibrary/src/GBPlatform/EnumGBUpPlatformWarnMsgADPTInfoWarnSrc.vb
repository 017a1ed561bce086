Namespace GBPlatform
    ''' <summary>
    ''' Warning source: 1 terminal, 2 enterprise platform, 3 government platform, 9 other.
    ''' </summary>
    Public Enum EnumGBUpPlatformWarnMsgADPTInfoWarnSrc As Byte
        车载终端 = 1
        企业监控平台 = 2
        政府监管平台 = 3
        其他 = 9
    End Enum
End Namespace
