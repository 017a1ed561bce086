''' <summary>
''' Byte states 0 to 3 by order, starting with Factory_StartDeparture.
''' </summary>
Public Enum EnumFiveDataState As Byte
    Factory_StartDeparture = 0
    Transit_StartInTransit
    Port_TransitReceiptConfirmation
    Transit_ReceiptConfirmation
End Enum
