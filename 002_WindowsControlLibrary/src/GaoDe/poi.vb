Namespace GaoDe
''' <summary>
''' Serializable record of seven string properties that only stores values and has no behaviour of
''' its own.
''' </summary>
<Serializable()>
Public Class poi
    Public Property id As String
    Public Property name As String
    Public Property type As String
    Public Property address As String
    Public Property location As String
    Public Property direction As String
    Public Property distance As String
End Class
End Namespace
