' Stand-in for the LIS that receives packing-list ("five data") records, used to run and test
' the resend program here. Usage: LisStub.exe PORT RECORD_FILE
' It takes POST /logi/fiveData_transit/ with a JSON array, appends each record to RECORD_FILE as
' one JSON line, and answers with what it computed from the body: the record count and the
' packing-list numbers and sync types it saw. A body that is not a JSON array gets 400.
Module LisStub

    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim recordFile As String = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/logi/fiveData_transit/", port))
        listener.Start()
        Console.WriteLine("LIS stand-in listening on 127.0.0.1:" & port)
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As String
            Try
                If ctx.Request.HttpMethod.ToUpperInvariant <> "POST" Then Throw New InvalidOperationException("POST only")
                Dim body As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                Dim records As JArray = JArray.Parse(body)
                SyncLock recordFile
                    File.AppendAllLines(recordFile, records.Select(Function(t) t.ToString(Newtonsoft.Json.Formatting.None)), New UTF8Encoding(False))
                End SyncLock
                Dim result As New JObject From {
                    {"code", 0},
                    {"count", records.Count},
                    {"Doc_Number", New JArray(records.Select(Function(t) CStr(t("Doc_Number"))).Distinct())},
                    {"syncType", New JArray(records.Select(Function(t) CInt(t("syncType"))).Distinct())}
                }
                answer = result.ToString(Newtonsoft.Json.Formatting.None)
            Catch ex As Exception
                status = 400
                answer = New JObject From {{"code", 1}, {"message", ex.Message}}.ToString(Newtonsoft.Json.Formatting.None)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            Console.WriteLine(answer)
        End While
    End Sub

End Module
