''' <summary>
''' Takes a taxi message number from one element of a split string array.
''' </summary>
Public Class ClassTaxiMsg
    Public Property TaxiMsgNo As String = ""

    Public Sub New()
    End Sub

    Public Function FromStr(ByVal recArr() As String, ByVal startIndex As Integer) As Boolean
        Try
            ' A missing array, an index past the end or an empty element returns False and leaves
            ' TaxiMsgNo unchanged.
            If recArr Is Nothing OrElse recArr.Length <= startIndex Then Return False
            If recArr(startIndex) Is Nothing OrElse recArr(startIndex).Length = 0 Then Return False
            TaxiMsgNo = recArr(startIndex)
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiMsg_FromStr")
        End Try
        Return False
    End Function
End Class
