Imports Newtonsoft.Json

Public Class ClassJSONHelper

    Public Function JsonSerializerListNoZipNoUrlEncode(Of T)(ByVal list As List(Of T)) As String
        Return JsonConvert.SerializeObject(list)
    End Function

End Class
