Namespace GBPlatform
    ''' <summary>
    ''' Turns a list of region IDs to delete into one count byte followed by each ID. An empty list
    ''' gives a single zero byte.
    ''' </summary>
    Public Class ClassRegionDelete
        Public Property RegionIDs As New List(Of UInteger)

        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                ' CByte throws for more than 255 IDs, so such a list ends in a logged error and
                ' Nothing.
                b.Add(CByte(RegionIDs.Count))
                For Each id As UInteger In RegionIDs
                    b.AddRange(ConvertInt32ToArray(id))
                Next
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRegionDelete_ToBytes")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
