Namespace Mapx
    ''' <summary>
    ''' Single-member enum; ReceivingParty_中转库 = 0 is also its default value.
    ''' </summary>
    Public Enum EnumMapxZoneType
        ReceivingParty_中转库 = 0
    End Enum
End Namespace
