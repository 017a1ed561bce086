''' <summary>
''' Smooths the weight readings of a message sequence with a scalar Kalman filter.
''' </summary>
Public Class ClassOilReport

    Public Sub New()
    End Sub

    Public Function GetKFilterWeight(ByVal smList As List(Of ClassSendMsg), ByVal noiseRate As Integer) As List(Of ClassSendMsg)
        Try
            If smList Is Nothing OrElse smList.Count = 0 Then Return smList
            Dim q As Double = 1
            Dim r As Double = noiseRate * q
            Dim x As Double = smList(0).weight
            Dim p As Double = r
            Dim retList As New List(Of ClassSendMsg)
            For Each sm As ClassSendMsg In smList
                ' Process noise q is 1 and measurement noise r is noiseRate. With noiseRate 4 and
                ' weights 10 then 20, the first step gives p 5, k 5/9, x 10 and p 2.22, and the
                ' second gives p 3.22, k 0.45 and x about 14.5. The items are changed in place.
                p = p + q
                Dim k As Double = p / (p + r)
                x = x + k * (sm.weight - x)
                p = (1 - k) * p
                sm.weight = x
                retList.Add(sm)
            Next
            Return retList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetKFilterWeight")
        End Try
        Return smList
    End Function
End Class
