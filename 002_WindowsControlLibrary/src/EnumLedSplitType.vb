''' <summary>
''' Two codes: ledSplit24 is 0, and ledSplit7E is 1 by order.
''' </summary>
Public Enum EnumLedSplitType
    ledSplit24 = 0
    ledSplit7E
End Enum
