Imports Newtonsoft.Json

Public Class ClassJSONHelper

    ''' <summary>
    ''' Uses Json.NET's default settings, with no compression or URL encoding applied.
    ''' </summary>
    Public Function JsonSerializerListNoZipNoUrlEncode(Of T)(ByVal list As List(Of T)) As String
        Return JsonConvert.SerializeObject(list)
    End Function

    ''' <summary>
    ''' obj is the fallback: it comes back when parsing throws or yields Nothing.
    ''' </summary>
    Public Function JsonDeserializer(Of T)(ByVal jsonString As String, ByVal obj As T) As T
        Try
            Dim ret As T = JsonConvert.DeserializeObject(Of T)(jsonString)
            If ret IsNot Nothing Then Return ret
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "JsonDeserializer")
        End Try
        Return obj
    End Function

End Class
