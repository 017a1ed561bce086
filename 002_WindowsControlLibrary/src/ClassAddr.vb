''' <summary>
''' Serializable address row: row id, longitude, latitude and address text.
''' </summary>
<Serializable()>
Public Class ClassAddr
    Public Property sn As Integer
    Public Property lng As Decimal
    Public Property lat As Decimal
    Public Property Addr As String = ""
End Class
