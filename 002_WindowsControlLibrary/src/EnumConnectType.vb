''' <summary>
''' Integer enum with a single member, valued 0.
''' </summary>
Public Enum EnumConnectType
    网关 = 0
End Enum
