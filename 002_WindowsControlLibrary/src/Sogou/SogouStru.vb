Namespace Sogou
    ''' <summary>
    ''' Empty class with no members, so instances carry no data.
    ''' </summary>
    Public Class SogouStru
    End Class
End Namespace
