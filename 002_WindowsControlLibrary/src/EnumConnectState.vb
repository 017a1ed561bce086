''' <summary>
''' Two integer codes: 0, then 1 assigned by declaration order.
''' </summary>
Public Enum EnumConnectState
    已连接 = 0
    未连接
End Enum
