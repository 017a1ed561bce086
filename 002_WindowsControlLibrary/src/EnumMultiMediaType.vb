''' <summary>
''' Byte codes 0 to 3, each value set explicitly.
''' </summary>
Public Enum EnumMultiMediaType As Byte
    图片 = 0
    音频 = 1
    视频 = 2
    文字 = 3
End Enum
