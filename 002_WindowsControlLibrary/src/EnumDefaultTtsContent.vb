''' <summary>
''' Integer enum whose only member, dftTts, has the value 0.
''' </summary>
Public Enum EnumDefaultTtsContent
    dftTts = 0
End Enum
