Namespace GBPlatform
    ''' <summary>
    ''' Turns Vin, Vno and VNoType, in that order, into bytes through ConvertStringToArray with
    ''' lengths 17, 12 and 12.
    ''' </summary>
    Public Class ClassTrackRecorderVINVnoVtype
        Public Property Vin As String = ""
        Public Property Vno As String = ""
        Public Property VNoType As String = ""
        Public Function ToBytes() As Byte()
            Dim l As New List(Of Byte)
            l.AddRange(ConvertStringToArray(Vin, 17))
            l.AddRange(ConvertStringToArray(Vno, 12))
            l.AddRange(ConvertStringToArray(VNoType, 12))
            Return l.ToArray
        End Function
    End Class
End Namespace
