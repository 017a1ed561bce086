Namespace GaoDe
''' <summary>
''' Serializable record of strings; its text form is name, direction and distance followed by 米.
''' </summary>
<Serializable()>
Public Class basicAddr
    Public Property id As String
    Public Property name As String
    Public Property direction As String
    Public Property distance As String
    Public Property location As String

    Public Overrides Function ToString() As String
        ' Joins without separators, so "A", "B" and "50" give "AB50米".
        Return String.Format("{0}{1}{2}米", Me.name, Me.direction, Me.distance)
    End Function
End Class
End Namespace
