Imports System.IO
Imports System.Net

Namespace GaoDe
''' <summary>
''' Performs GaoDe reverse geocoding over HTTP. The public GetGaoDeAddr starts an asynchronous
''' request for a coordinate, and the private overload runs as its callback: it reads the JSON
''' reply, deserializes it with Newtonsoft.Json and raises recGaoDeAddr. The key comes from the
''' constructor and the base URL from My.Settings. Failures in either step are only logged, so no
''' event is raised for a failed lookup.
''' </summary>
<Serializable()>
Public Class ClassGaoDeApi
    Private GaoDeKey As String = ""

    Public Event recGaoDeAddr(ByVal o As Object, ByVal GaoDeAddrResult As GaoDeAddrResult, ByVal lng As Double, ByVal lat As Double, ByVal recommandStr As String)

    Public Sub New(ByVal key As String)
        Me.GaoDeKey = key
    End Sub

    Public Sub GetGaoDeAddr(ByVal lng As Double, ByVal lat As Double, ByVal rowIndex As Integer)
        Try
            ' Longitude comes before latitude, each with at most six decimals; e.g. 116.4 and 39.9
            ' give location=116.4,39.9.
            Dim httpReq As HttpWebRequest = WebRequest.Create(String.Format("{0}/v3/geocode/regeo?output=json&location={1:0.######},{2:0.######}&key={3}&extensions=all", My.Settings.gaoDeUrl, lng, lat, GaoDeKey))
            ' The state array holds request, lng, lat and rowIndex in that order, and the callback
            ' reads it by position.
            httpReq.BeginGetResponse(AddressOf GetGaoDeAddr, New Object() {httpReq, lng, lat, rowIndex})
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetGaoDeAddr")
        End Try
    End Sub

    Private Sub GetGaoDeAddr(ByVal ir As IAsyncResult)
        Try
            Dim httpReq As HttpWebRequest = CType(ir.AsyncState(0), HttpWebRequest)
            Dim lng As Double = CType(ir.AsyncState(1), Double)
            Dim lat As Double = CType(ir.AsyncState(2), Double)
            Using sr As StreamReader = New StreamReader(httpReq.EndGetResponse(ir).GetResponseStream, True)
                ' Every [] becomes '' before deserializing, and only roads is put back to []; e.g.
                ' "pois":[] becomes "pois":''.
                Dim wstr As String = sr.ReadToEnd().Replace("[]", "''").Replace("""roads"":''", """roads"":[]")
                Dim result As GaoDeAddrResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GaoDeAddrResult)(wstr)
                ' The sender is the IAsyncResult, not this instance, and the adjusted JSON text
                ' goes out as recommandStr.
                RaiseEvent recGaoDeAddr(ir, result, lng, lat, wstr)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetGaoDeAddr1")
        End Try
    End Sub
End Class
End Namespace
