Namespace Voice
    ''' <summary>
    ''' Byte-backed; 上车拼车 is 0 and 下车退出拼车 is 1.
    ''' </summary>
    Public Enum EnumTaxiPinCheRequestCmd As Byte
        上车拼车 = 0
        下车退出拼车
    End Enum
End Namespace
