' Reads one eight-byte mileage record at i: first a three-byte big-endian count in tenths (00 04
' D2 = 1234 gives 123.4), then a five-byte clock. i advances by 8, and any exception propagates to
' the caller.
Namespace GBPlatform
    Public Class ClassTrackRecorderMileDataBloack
        Public Function FromBytes(ByVal data As Byte(), ByRef i As Integer) As Boolean
            With Me
                Dim tmp As Int32 = data(i)
                i += 1
                tmp <<= 8
                tmp += data(i)
                i += 1
                tmp <<= 8
                tmp += data(i)
                i += 1
                .Mile = CSng(tmp / 10)
                .CurrentTime = CmdGetTrackRecorderClock(data, i, 5)
                i += 5
            End With
            Return True
        End Function

        Public Property Mile As Single
        Public Property CurrentTime As Date
    End Class
End Namespace
