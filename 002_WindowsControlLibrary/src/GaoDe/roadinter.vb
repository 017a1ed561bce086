Namespace GaoDe
''' <summary>
''' Serializable record of strings: direction, distance and location, plus an id and a name for a
''' first entry and a second entry.
''' </summary>
<Serializable()>
Public Class roadinter
    Public Property direction As String
    Public Property distance As String
    Public Property location As String
    Public Property first_id As String
    Public Property first_name As String
    Public Property second_id As String
    Public Property second_name As String
End Class
End Namespace
