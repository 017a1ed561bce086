Namespace Voice
    ''' <summary>
    ''' Byte-backed; 未审核 is 0 and 审核通过 follows as 1.
    ''' </summary>
    Public Enum EnumReviewStatus As Byte
        未审核 = 0
        审核通过
    End Enum
End Namespace
