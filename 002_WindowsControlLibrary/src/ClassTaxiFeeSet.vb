''' <summary>
''' Holds the day and night taxi fare parameters, with the night window kept as strings, without the
''' row keys that ClassTaxiFeeSetReport carries.
''' </summary>
Public Class ClassTaxiFeeSet
    Public Property dayStartPrice As Decimal
    Public Property dayPrice As Decimal
    Public Property dayGBPrice As Decimal
    Public Property nightStartPrice As Decimal
    Public Property nightPrice As Decimal
    Public Property nightStartTime As String
    Public Property nightEndTime As String
    Public Property startDistance As Decimal
    Public Property distance As Decimal
End Class
