''' <summary>
''' Three integer run-state codes, 0 to 2, set explicitly.
''' </summary>
Public Enum EnumCarRunState
    停车 = 0
    行驶 = 1
    怠速 = 2
End Enum
