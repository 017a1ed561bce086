''' <summary>
''' An empty class with no members; it holds no data and does no work.
''' </summary>
Public Class ClassCar

End Class
