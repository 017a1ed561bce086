Namespace GBPlatform
    ''' <summary>
    ''' Reads a 65-byte speed block at offset i: a 5-byte start clock, then 60 one-byte speed
    ''' values. It moves i forward by 65.
    ''' </summary>
    Public Class ClassTrackRecorderSpeedBlock
        Public Function FromBytes(ByVal data As Byte(), ByRef i As Integer) As Boolean
            If i + 65 > data.Length Then Throw New ArgumentException("speed block")
            StartTime = CmdGetTrackRecorderClock(data, i, 5)
            i += 5
            For j As Integer = 0 To 59
                ' Speeds is added to, never cleared, so two calls on one instance give 120
                ' entries.
                Speeds.Add(data(i))
                i += 1
            Next
            Return True
        End Function
        Public Property StartTime As Date
        Public Property Speeds As List(Of Byte) = New List(Of Byte)
    End Class
End Namespace
