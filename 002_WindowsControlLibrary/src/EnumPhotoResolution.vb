''' <summary>
''' Integer enum whose only member, photoResolution, has the value 0.
''' </summary>
Public Enum EnumPhotoResolution
    photoResolution = 0
End Enum
