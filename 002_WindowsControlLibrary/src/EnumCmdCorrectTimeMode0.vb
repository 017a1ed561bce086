''' <summary>
''' Two integer codes: Query is 0 and CorrectTime is 1.
''' </summary>
Public Enum EnumCmdCorrectTimeMode0
    Query = 0
    CorrectTime = 1
End Enum
