''' <summary>
''' Serializable driver work-log position with its address text.
''' </summary>
<Serializable()>
Public Class ClassDriverWorkLog
    Public Property lng As Decimal
    Public Property lat As Decimal
    Public Property addr As String = ""
End Class
