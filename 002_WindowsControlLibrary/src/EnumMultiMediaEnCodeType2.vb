''' <summary>
''' Integer enum whose only member, photoType, has the value 0.
''' </summary>
Public Enum EnumMultiMediaEnCodeType2
    photoType = 0
End Enum
