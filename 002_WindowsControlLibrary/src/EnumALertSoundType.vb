''' <summary>
''' Two integer sound kinds: alert is 0 and ring is 1.
''' </summary>
Public Enum EnumALertSoundType
    alert = 0
    ring = 1
End Enum
