''' <summary>
''' Holds a terminal ID, a vehicle number and a vehicle serial together.
''' </summary>
Public Class ClassPositionTree
    Public Property Tid As String
    Public Property Vno As String
    Public Property Vsn As Integer
End Class
