''' <summary>
''' Pairs a node's name with its display text.
''' </summary>
Public Class ClassCheckedNode
    Public Property NodeName As String
    Public Property NodeText As String
End Class
