''' <summary>
''' Holds a carrier name and number, both starting as empty strings.
''' </summary>
Public Class ClassZenriRenCarrier
    Public Property carrier_name As String = ""
    Public Property carrier_num As String = ""
End Class
