Namespace GBPlatform
    ''' <summary>
    ''' Single byte code 0 for the in-city business area; nothing else is defined.
    ''' </summary>
    Public Enum EnumBussinessArea As Byte
        市内 = 0
    End Enum
End Namespace
