''' <summary>
''' Serializable alert position with its longitude, latitude and address text.
''' </summary>
<Serializable()>
Public Class ClassAlertMsg
    Public Property Longtitude As Decimal
    Public Property Latitude As Decimal
    Public Property addr As String = ""
End Class
