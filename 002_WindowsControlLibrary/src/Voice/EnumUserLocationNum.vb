Namespace Voice
    ''' <summary>
    ''' Byte-backed; 普通用户 is 0 and 西安分公司 is 1.
    ''' </summary>
    Public Enum EnumUserLocationNum As Byte
        普通用户 = 0
        西安分公司
    End Enum
End Namespace
