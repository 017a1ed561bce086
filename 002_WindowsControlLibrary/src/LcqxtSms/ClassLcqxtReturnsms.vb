Namespace LcqxtSms
    ''' <summary>
    ''' String fields parsed from the gateway's XML reply, with a one-line labelled text form for
    ''' logs.
    ''' </summary>
    Public Class ClassLcqxtReturnsms
        Public Property returnstatus As String = ""
        Public Property message As String = ""
        Public Property remainpoint As String = ""
        Public Property taskID As String = ""
        Public Property successCounts As String = ""

        Public Overrides Function ToString() As String
            ' A field that SendSms set to Nothing, because its element was missing, prints as
            ' empty.
            Return String.Format("returnstatus:{0},message:{1},remainpoint:{2},taskID:{3},successCounts:{4}", returnstatus, message, remainpoint, taskID, successCounts)
        End Function
    End Class
End Namespace
