Namespace GBPlatform
    ''' <summary>
    ''' Reads one 28-byte driver overtime record at offset i: an 18-byte driver ID and two 5-byte
    ''' clocks. It moves i past the record.
    ''' </summary>
    Public Class ClassTrackRecorderSingleDriverOverTime
        Public Function FromBytes(ByVal data As Byte(), ByRef i As Integer) As Boolean
            ' Too little data throws instead of returning False; True is the only return value.
            If i + 28 > data.Length Then Throw New ArgumentException("over time record")
            DriverID = GetStringFromByteArray(data, 18, i)
            i += 18
            StartTime = CmdGetTrackRecorderClock(data, i, 5)
            i += 5
            EndTime = CmdGetTrackRecorderClock(data, i, 5)
            i += 5
            Return True
        End Function
        Public Property DriverID As String = ""
        Public Property StartTime As Date
        Public Property EndTime As Date
    End Class
End Namespace
