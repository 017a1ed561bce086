Namespace Voice
    ''' <summary>
    ''' Byte-backed; members take 0, 1 and 2 in declaration order.
    ''' </summary>
    Public Enum EnumIsPinCheStatus As Byte
        不是拼车状态 = 0
        拼车预备
        在拼车状态
    End Enum
End Namespace
