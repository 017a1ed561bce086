Namespace GBPlatform
    ''' <summary>
    ''' Network-type values 1, 2 and 4 are distinct bits, so they can be combined.
    ''' </summary>
    Public Enum EnumGBAVExecuteCondition As Byte
        WIFI = 1
        LAN = 2
        移动网络 = 4
    End Enum
End Namespace
