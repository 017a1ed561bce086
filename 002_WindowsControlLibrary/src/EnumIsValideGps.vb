''' <summary>
''' Byte codes 0 to 3, each value set explicitly.
''' </summary>
Public Enum EnumIsValideGps As Byte
    无效定位 = 0
    有定位 = 1
    高精度 = 2
    无效 = 3
End Enum
