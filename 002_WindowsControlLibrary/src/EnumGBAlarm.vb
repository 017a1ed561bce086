''' <summary>
''' UShort alarm codes with explicit hex values 1 and 14.
''' </summary>
Public Enum EnumGBAlarm As UShort
    超速报警 = &H1
    震动报警 = &HE
End Enum
