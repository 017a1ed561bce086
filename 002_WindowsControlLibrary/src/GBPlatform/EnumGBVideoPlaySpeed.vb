Namespace GBPlatform
    ''' <summary>
    ''' Speed codes: 0 invalid, then 1 to 5 for one to sixteen times speed.
    ''' </summary>
    Public Enum EnumGBVideoPlaySpeed As Byte
        无效 = 0
        一倍 = 1
        两倍 = 2
        四倍 = 3
        八倍 = 4
        十六倍 = 5
    End Enum
End Namespace
