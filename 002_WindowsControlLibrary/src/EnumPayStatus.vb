''' <summary>
''' Byte codes 0 to 4, assigned purely by member order.
''' </summary>
Public Enum EnumPayStatus As Byte
    未结款
    审核中
    已审核
    已结款
    所有状态
End Enum
