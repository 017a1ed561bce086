Namespace GBPlatform
    ''' <summary>
    ''' Turns a driver code and ID into bytes: the three low bytes of the numeric code, most
    ''' significant first, then DriverID through ConvertStringToArray at length 18.
    ''' </summary>
    Public Class ClassTrackRecorderDriverCodeDataBlock
        Public Property DriverCode As String = ""
        Public Property DriverID As String = ""
        Public Function ToBytes() As Byte()
            Dim code As Integer = Val(DriverCode)
            ' Example: DriverCode "66051" gives 0x01 0x02 0x03; bits above 24 are dropped.
            Dim l As New List(Of Byte) From {CByte((code >> 16) And &HFF), CByte((code >> 8) And &HFF), CByte(code And &HFF)}
            l.AddRange(ConvertStringToArray(DriverID, 18))
            Return l.ToArray
        End Function
    End Class
End Namespace
