Namespace ObsetSms
    ''' <summary>
    ''' Posts one SMS to the URL in the obsetSmsUrl setting and returns the gateway's raw reply
    ''' without parsing it; any failure is logged and gives Nothing.
    ''' </summary>
    Public Class ClassObsetSmsManager
        Public Function SendSms(ByVal custId As String, ByVal userName As String, ByVal pwd As String, ByVal phone As String, ByVal content As String, ByVal state As Object) As String
            Try
                Return ModuleSmsPost.PostSms(My.Settings.obsetSmsUrl, custId, userName, pwd, phone, content)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassObsetSmsManager_SendSms")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
