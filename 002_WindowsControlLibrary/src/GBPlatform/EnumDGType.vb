Namespace GBPlatform
    ''' <summary>
    ''' Single byte code 0 meaning non-dangerous goods; nothing else is defined.
    ''' </summary>
    Public Enum EnumDGType As Byte
        非危险品 = 0
    End Enum
End Namespace
