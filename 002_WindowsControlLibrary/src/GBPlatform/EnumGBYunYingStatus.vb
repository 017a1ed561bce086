Namespace GBPlatform
    ''' <summary>
    ''' Operating state byte: 0 in service, 1 out of service.
    ''' </summary>
    Public Enum EnumGBYunYingStatus As Byte
        运营状态 = 0
        停运状态 = 1
    End Enum
End Namespace
