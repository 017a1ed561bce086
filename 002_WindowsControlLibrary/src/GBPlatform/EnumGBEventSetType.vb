Namespace GBPlatform
    ''' <summary>
    ''' Event setting modes 0 to 4: delete all, update, append, modify, delete selected.
    ''' </summary>
    Public Enum EnumGBEventSetType As Byte
        删除终端现有所有事件 = 0
        更新事件 = 1
        追加事件 = 2
        修改事件 = 3
        删除特定几项事件 = 4
    End Enum
End Namespace
