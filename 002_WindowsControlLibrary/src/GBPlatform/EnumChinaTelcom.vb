Namespace GBPlatform
    ''' <summary>
    ''' UShort carrier codes used by ClassLocInfo.MNC; value 2 is undefined.
    ''' </summary>
    Public Enum EnumChinaTelcom As UShort
        中国移动 = 0
        中国联通 = 1
        中国电信 = 3
    End Enum
End Namespace
