''' <summary>
''' Integer enum whose only member, mode, has the value 0.
''' </summary>
Public Enum EnumDriveLongTimeAlertOprMode
    mode = 0
End Enum
