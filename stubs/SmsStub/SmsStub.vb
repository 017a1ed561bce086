' Stand-in for the SMS gateways the taxi voice unit posts to (ObsetSms and LcqxtSms, the
' library's obsetSmsUrl and lcqxtSmsUrl settings), used to run and test it here.
' Usage: SmsStub.exe PORT RECORD_FILE
' It takes a form POST on any path (action, userid, account, password, mobile, content), appends
' each message it takes to RECORD_FILE as one JSON line, and answers with a returnsms XML
' computed from the form: Success with the message's sequence number and the count of numbers
' in mobile, or Faild with what is missing.
Module SmsStub

    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim recordFile As String = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        listener.Start()
        Console.WriteLine("SMS stand-in listening on 127.0.0.1:" & port)
        Dim taskID As Integer = 0
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
            Dim form = Web.HttpUtility.ParseQueryString(body, Encoding.UTF8)
            Dim missing As String = String.Join(",", {"action", "mobile", "content"}.Where(Function(k) String.IsNullOrEmpty(form(k))))
            Dim status As String = "Success"
            Dim message As String = "ok"
            Dim counts As Integer = 0
            If missing.Length > 0 OrElse form("action") <> "send" Then
                status = "Faild"
                message = If(missing.Length > 0, "缺少" & missing, "action不是send")
            Else
                taskID += 1
                Dim mobiles As String() = form("mobile").Split(","c).Where(Function(m) m.Trim.Length > 0).ToArray
                counts = mobiles.Length
                Dim record As New JObject From {
                    {"taskID", taskID}, {"userid", form("userid")}, {"account", form("account")},
                    {"mobile", New JArray(mobiles)}, {"content", form("content")}, {"path", ctx.Request.Url.AbsolutePath}}
                File.AppendAllText(recordFile, record.ToString(Newtonsoft.Json.Formatting.None) & vbLf, New UTF8Encoding(False))
            End If
            Dim answer As New XElement("returnsms",
                New XElement("returnstatus", status), New XElement("message", message),
                New XElement("taskID", If(status = "Success", taskID.ToString, "")), New XElement("successCounts", counts))
            Dim bytes As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8"" ?>" & answer.ToString)
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            Console.WriteLine(answer.ToString(SaveOptions.DisableFormatting))
        End While
    End Sub

End Module
