Namespace Voice
    ''' <summary>
    ''' Byte-backed; 普通用户 = 0 is its only member.
    ''' </summary>
    Public Enum EnumTaxiUserType As Byte
        普通用户 = 0
    End Enum
End Namespace
