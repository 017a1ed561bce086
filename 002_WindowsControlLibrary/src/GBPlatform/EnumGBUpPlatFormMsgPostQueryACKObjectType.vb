Namespace GBPlatform
    ''' <summary>
    ''' Query reply target, codes 1 to 3, from the connected platform to all of its businesses.
    ''' </summary>
    Public Enum EnumGBUpPlatFormMsgPostQueryACKObjectType As Byte
        当前连接的下级平台 = 1
        下级平台所属单一业户 = 2
        下级平台所属所有业户 = 3
    End Enum
End Namespace
