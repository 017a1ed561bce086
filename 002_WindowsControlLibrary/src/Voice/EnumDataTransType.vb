Namespace Voice
    ''' <summary>
    ''' Byte-backed; members take 0, 1 and 2 in declaration order.
    ''' </summary>
    Public Enum EnumDataTransType As Byte
        无 = 0
        转发给分组
        转发给用户
    End Enum
End Namespace
