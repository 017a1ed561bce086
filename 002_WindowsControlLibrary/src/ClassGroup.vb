''' <summary>
''' Plain pair of a group's numeric id and its name.
''' </summary>
Public Class ClassGroup
    Public Property GroupID As Integer
    Public Property GroupName As String
End Class
