''' <summary>
''' A pair of start and end timestamps, with no checks between them.
''' </summary>
Public Class DateInMonth
    Public Property StartDate As DateTime
    Public Property EndDate As DateTime
End Class
