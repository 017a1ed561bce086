Imports System.Net

''' <summary>
''' Posts the send action to the given URL as HTML form fields carrying the customer id, account,
''' password, mobile and content, and returns the reply decoded as UTF-8. Network errors are not
''' caught here, so they reach the callers.
''' </summary>
Public Module ModuleSmsPost
    Public Function PostSms(ByVal url As String, ByVal custId As String, ByVal userName As String, ByVal pwd As String, ByVal phone As String, ByVal content As String) As String
        Using wc As New WebClient
            wc.Encoding = Text.Encoding.UTF8
            Dim form As New Specialized.NameValueCollection
            form.Add("action", "send")
            form.Add("userid", custId)
            form.Add("account", userName)
            form.Add("password", pwd)
            form.Add("mobile", phone)
            form.Add("content", content)
            Return Text.Encoding.UTF8.GetString(wc.UploadValues(url, "POST", form))
        End Using
    End Function
End Module
