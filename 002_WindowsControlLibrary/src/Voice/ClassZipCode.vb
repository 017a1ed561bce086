Namespace Voice
    ''' <summary>
    ''' One zipcode table row; InitFromDB trims each of its three fields.
    ''' </summary>
    Public Class ClassZipCode
        Public Property zipCode As String = ""
        Public Property cityName As String = ""
        Public Property regionName As String = ""
    End Class
End Namespace
