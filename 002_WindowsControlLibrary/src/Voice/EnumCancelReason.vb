Namespace Voice
    ''' <summary>
    ''' Byte-backed; 未知 = 0 is the only value defined.
    ''' </summary>
    Public Enum EnumCancelReason As Byte
        未知 = 0
    End Enum
End Namespace
