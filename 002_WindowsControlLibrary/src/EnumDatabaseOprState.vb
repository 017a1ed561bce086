''' <summary>
''' Codes 0 to 4 by order: insert 1, update 2, delete 3.
''' </summary>
Public Enum EnumDatabaseOprState
    未知 = 0
    insert
    update
    delete
    添加
End Enum
