Namespace Voice
    ''' <summary>
    ''' A serializable pairing of a user id and a call id, both set by the constructor.
    ''' </summary>
    <Serializable()>
    Public Class ClassTaxiUserIDCallID
        Public Sub New(ByVal userID As String, ByVal callID As Integer)
            Me.UserID = userID
            Me.CallID = callID
        End Sub
        Public Property UserID As String
        Public Property CallID As Integer
    End Class
End Namespace
