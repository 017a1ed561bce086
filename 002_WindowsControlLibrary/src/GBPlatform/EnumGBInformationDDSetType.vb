Namespace GBPlatform
    ''' <summary>
    ''' Menu setting modes 0 to 3: delete all items, update, append, modify.
    ''' </summary>
    Public Enum EnumGBInformationDDSetType As Byte
        删除终端全部信息项 = 0
        更新菜单 = 1
        追加菜单 = 2
        修改菜单 = 3
    End Enum
End Namespace
