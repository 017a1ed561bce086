Imports Newtonsoft.Json.Linq

Namespace Mapx
    ''' <summary>
    ''' Named polygon whose vertices FromStrForTrans loads from a JSON list and IsPointInPolyGon
    ''' tests as a closed ring, with the last vertex joined to the first.
    ''' </summary>
    <Serializable()>
    Public Class MMLine
        Public Property infoName As String = ""
        Public Property DisplayContent As String = ""
        Public Property Points As New List(Of MMapPoint)

        Public Function IsPointInPolyGon(ByVal p As MMapPoint) As Boolean
            Dim n As Integer = Points.Count
            If p Is Nothing OrElse n < 3 Then Return False
            Dim inside As Boolean = False
            Dim j As Integer = n - 1
            For i As Integer = 0 To n - 1
                Dim pi As MMapPoint = Points(i)
                Dim pj As MMapPoint = Points(j)
                ' Ray casting: inside toggles for each edge that straddles the horizontal line
                ' through p and crosses it to the right of p, and the straddle test keeps pj.Y −
                ' pi.Y nonzero. For the unit square and p = (0.5, 0.5), only the edge at x = 1
                ' counts, which gives True.
                If (pi.Y > p.Y) <> (pj.Y > p.Y) AndAlso p.X < (pj.X - pi.X) * (p.Y - pi.Y) / (pj.Y - pi.Y) + pi.X Then
                    inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function

        Public Function FromStrForTrans(ByVal arr() As String, ByVal startIndex As Integer) As Boolean
            Try
                If arr Is Nothing OrElse arr.Length <= startIndex Then Return False
                Dim pts As New List(Of MMapPoint)
                ' The text is URL-decoded first, and each element may be either [x, y] or an
                ' object with X and Y.
                For Each t As JToken In JArray.Parse(System.Web.HttpUtility.UrlDecode(arr(startIndex)))
                    If t.Type = JTokenType.Array Then
                        pts.Add(New MMapPoint(CDbl(t(0)), CDbl(t(1))))
                    Else
                        pts.Add(New MMapPoint(CDbl(t("X")), CDbl(t("Y"))))
                    End If
                Next
                If pts.Count = 0 Then Return False
                ' Points is replaced only after every element has parsed, so an empty list or a
                ' parse error leaves the previous polygon in place.
                Points = pts
                If arr.Length > startIndex + 1 Then infoName = arr(startIndex + 1)
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "MMLine_FromStrForTrans")
            End Try
            Return False
        End Function
    End Class
End Namespace
