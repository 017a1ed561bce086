''' <summary>
''' Serializable pairing of a ClassSendMsg with a text tag.
''' </summary>
<Serializable()>
Public Class ClassExtendInfoReport
    Public Property PreExtendInfo As ClassSendMsg
    Public Property Tag As String = ""
End Class
