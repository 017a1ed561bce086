Namespace GBPlatform
    ''' <summary>
    ''' UInteger call-time limits: 0 allows no calls, 0xFFFFFFFF means unlimited.
    ''' </summary>
    Public Enum EnumGBCallTime As UInteger
        不允许通话 = 0
        不限制 = &HFFFFFFFFUI
    End Enum
End Namespace
