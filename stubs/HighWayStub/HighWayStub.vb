' Stand-in for the highway block-information service of the Ministry of Transport (glcx.moc.gov.cn),
' used to run and test ClassHighWayBlockInfoManager here. Usage: HighWayStub.exe PORT DATA_FILE
' DATA_FILE is a JSON array of blocks: block_id, center_coord, start_time and a "details" array.
' GET /chinahighway/newMsg.do?callback=NAME answers NAME([...]) with the summary of every block;
' GET /chinahighway/idLinker.do?onePageCount=N&currentPage=P&id=ID answers {"total":T,"rows":[...]}
' with page P of ID's details, each carrying the block's id, center_coord and start_time.
Module HighWayStub

    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim blocks As JArray = JArray.Parse(File.ReadAllText(args(1), Encoding.UTF8))
        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/chinahighway/", port))
        listener.Start()
        Console.WriteLine("highway stand-in listening on 127.0.0.1:" & port)
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As String
            Try
                Dim q = ctx.Request.QueryString
                Select Case ctx.Request.Url.AbsolutePath
                    Case "/chinahighway/newMsg.do"
                        Dim summary As New JArray(blocks.Select(Function(b) New JObject From {
                            {"block_id", b("block_id")}, {"center_coord", b("center_coord")}, {"start_time", b("start_time")}}))
                        answer = q("callback") & "(" & summary.ToString(Newtonsoft.Json.Formatting.None) & ")"
                    Case "/chinahighway/idLinker.do"
                        Dim block = blocks.FirstOrDefault(Function(b) CStr(b("block_id")) = q("id"))
                        Dim details As JToken() = If(block Is Nothing, New JToken() {}, block("details").ToArray())
                        Dim pageSize As Integer = CInt(If(q("onePageCount"), "5"))
                        Dim page As Integer = CInt(If(q("currentPage"), "1"))
                        Dim rows As New JArray(details.Skip((page - 1) * pageSize).Take(pageSize).Select(Function(d)
                                                                                                            Dim r As JObject = d.DeepClone()
                                                                                                            r("id") = block("block_id")
                                                                                                            r("center_coord") = block("center_coord")
                                                                                                            r("start_time") = block("start_time")
                                                                                                            Return r
                                                                                                        End Function))
                        answer = New JObject From {{"total", details.Length}, {"rows", rows}}.ToString(Newtonsoft.Json.Formatting.None)
                    Case Else
                        status = 404
                        answer = "not found: " & ctx.Request.Url.AbsolutePath
                End Select
            Catch ex As Exception
                status = 400
                answer = ex.Message
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "text/javascript; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            Console.WriteLine(ctx.Request.Url.PathAndQuery & " -> " & status)
        End While
    End Sub

End Module
