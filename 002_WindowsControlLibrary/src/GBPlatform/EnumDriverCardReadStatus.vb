Namespace GBPlatform
    ''' <summary>
    ''' Driver IC card read result: 0 success, 1 to 4 failure causes.
    ''' </summary>
    Public Enum EnumDriverCardReadStatus As Byte
        IC卡读卡成功 = 0
        卡片密钥认证未通过 = 1
        卡片已被锁定 = 2
        卡片被拔出 = 3
        数据校验错误 = 4
    End Enum
End Namespace
