''' <summary>
''' Detail line tied to a ClassFiveData through Five_Id; both ids start at -1.
''' </summary>
Public Class ClassFiveDetailData
    Public Property ID As Integer = -1
    Public Property Five_Id As Integer = -1
    Public Property Line_Id As String = ""
End Class
