Namespace GBPlatform
    ''' <summary>
    ''' Byte flag: 0 keeps the item, 1 deletes it.
    ''' </summary>
    Public Enum EnumDeleteFlag As Byte
        保留 = 0
        删除 = 1
    End Enum
End Namespace
