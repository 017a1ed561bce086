Namespace GBPlatform
    ''' <summary>
    ''' Storage filter byte: 0 all, 1 main, 2 disaster backup.
    ''' </summary>
    Public Enum EnumGBVideoResourceMemoryType As Byte
        所有存储器 = 0
        主存储器 = 1
        灾备存储器 = 2
    End Enum
End Namespace
