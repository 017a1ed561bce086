Namespace Voice
    ''' <summary>
    ''' Byte-backed; its single member 汇联出租车 has value 0.
    ''' </summary>
    Public Enum EnumClientUserType As Byte
        汇联出租车 = 0
    End Enum
End Namespace
