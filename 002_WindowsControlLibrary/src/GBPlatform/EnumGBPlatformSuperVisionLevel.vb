Namespace GBPlatform
    ''' <summary>
    ''' Supervision level byte: 0 urgent, 1 normal.
    ''' </summary>
    Public Enum EnumGBPlatformSuperVisionLevel As Byte
        紧急 = 0
        一般 = 1
    End Enum
End Namespace
