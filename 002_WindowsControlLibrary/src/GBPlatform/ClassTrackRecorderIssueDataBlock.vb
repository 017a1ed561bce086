' Decodes a six-byte stop time followed by repeating two-byte pairs of speed and status. Each pair
' becomes a ClassTrackRecorderIssueDataBlockBasic appended to SpeedAndStatus. SetSatus and
' GetStatus map the status byte's top bit to and from ZhiDongXinHao.
Namespace GBPlatform
    Public Class ClassTrackRecorderIssueDataBlock
        Public Function FromBytes(ByVal data As Byte()) As Boolean
            Try
                Dim i As Integer = 0
                With Me
                    .StopTime = CmdGetTrackRecorderClock(data, i, 6)
                    i += 6
                    ' The pairs must fill the rest exactly. With an odd leftover byte, the status
                    ' read throws and FromBytes returns False, but the pairs already added stay in
                    ' the list.
                    While i < data.Length
                        Dim ssb As New ClassTrackRecorderIssueDataBlockBasic
                        ssb.Speed = data(i)
                        i += 1
                        ssb.SetSatus(data(i))
                        i += 1
                        .SpeedAndStatus.Add(ssb)
                    End While
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderIssueSpeedData")
            End Try
            Return False
        End Function
        Public Property StopTime As Date
        Public Property SpeedAndStatus As List(Of ClassTrackRecorderIssueDataBlockBasic) = New List(Of ClassTrackRecorderIssueDataBlockBasic)

    End Class
    Public Class ClassTrackRecorderIssueDataBlockBasic
        Public Property Speed As Byte
        Public Property Status As ClassTrackRecorderIssueDataBlockProperty = New ClassTrackRecorderIssueDataBlockProperty
        Public Sub SetSatus(ByVal b As Byte)
            ' Only bit 7 is kept, so &H80 gives 1 and &H7F gives 0.
            Status.ZhiDongXinHao = CType(b >> 7, EnumGBEnableState)
        End Sub
        Public Function GetStatus(ByVal status As ClassTrackRecorderIssueDataBlockProperty) As Byte
            Dim tmp As Byte = status.ZhiDongXinHao
            tmp <<= 7
            Return tmp
        End Function
    End Class
    Public Class ClassTrackRecorderIssueDataBlockProperty
        Public Property ZhiDongXinHao As EnumGBEnableState

    End Class
End Namespace
