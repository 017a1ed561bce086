Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class NetworkJobsTests
    ''' <summary>
    ''' GBK encoding shared by the helpers below. It sizes each expected reply in bytes, turns
    ''' received bytes back into text, and decodes the gb2312 quoted-printable mail parts.
    ''' </summary>
    Private Shared ReadOnly Gbk As Encoding = Encoding.GetEncoding("GBK")

    ''' <summary>
    ''' Gets an unused loopback port by binding to port 0 and reading the number the OS assigned. It
    ''' then stops the listener so the SMTP server process started later can bind that port. Nothing
    ''' holds the port after Stop.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' The replies on the socket have no delimiters, so each one is read by exact length: the GBK
    ''' byte count of the expected text. For example, "T1:7E 02 0A" is 11 bytes, so 11 bytes are
    ''' read. A closed peer (Receive returns 0) ends the read early, and the 5-second timeout turns
    ''' a missing reply into a SocketException instead of a hang.
    ''' </summary>
    Private Shared Function ReadText(ByVal s As Socket, ByVal expected As String) As String
        ' VB array bounds are upper indexes, so count - 1 gives exactly count bytes.
        Dim buf(Gbk.GetByteCount(expected) - 1) As Byte
        Dim got As Integer = 0
        s.ReceiveTimeout = 5000
        While got < buf.Length
            Dim n As Integer = s.Receive(buf, got, buf.Length - got, SocketFlags.None)
            If n = 0 Then Exit While
            got += n
        End While
        Return Gbk.GetString(buf, 0, got)
    End Function

    ''' <summary>
    ''' Decodes quoted-printable text. Soft line breaks ("=" at the end of a line) are removed
    ''' first. Then each "=XX" becomes byte 0xXX and every other character becomes its own byte. The
    ''' bytes are read as GBK, matching the gb2312 charset the mail declares. Example: "a=3Db" gives
    ''' bytes 61 3D 62, which is "a=b".
    ''' </summary>
    Private Shared Function QuotedPrintable(ByVal s As String) As String
        Dim bytes As New List(Of Byte)
        s = RegularExpressions.Regex.Replace(s, "=\r?\n", "")
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "="c Then
                ' An escape uses three characters: "=" plus two hex digits.
                bytes.Add(Convert.ToByte(s.Substring(i + 1, 2), 16)) : i += 3
            Else
                bytes.Add(CByte(AscW(s(i)))) : i += 1
            End If
        End While
        Return Gbk.GetString(bytes.ToArray)
    End Function

    <Fact>
    Public Sub ConsoleCommands_AnswerOverTheConnection()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim itcp As New TITCP("console")
        itcp.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        Using peer As Socket = listener.AcceptSocket()
            Dim tm As New ClassTerminalLoginInfoManager
            ' T2 is registered before T1, yet the cmdgetlist reply expects "T1 T2", so the listing
            ' does not follow registration order.
            tm.UpDateVehicle("T2", "10.0.0.2", 7002, Nothing, EnumIsValideGps.无效定位, EnumTerminalLoginMode.普通通知, "120.1", "30.2")
            tm.UpDateVehicle("T1", "10.0.0.1", 7001, Nothing, EnumIsValideGps.无效定位, EnumTerminalLoginMode.普通通知, "121.5", "31.2")
            Dim vim As New ClassVehicleInfoManager
            vim.GetVehicleInfoHash().Add(1, New ClassVehicleInfo)
            Dim track As New ClassTrackTidManager
            ' Splits each command line on commas. The first field is the command name and the
            ' whole array is passed as arguments. The last argument names a service that is not
            ' registered.
            Dim run = Sub(line As String, viManager As ClassVehicleInfoManager)
                          Dim arr() As String = line.Split(","c)
                          GetControlCmd(arr(0), itcp, tm, viManager, arr, track, "noSuchService")
                      End Sub

            Dim expected As New List(Of String)
            run("cmdgetlist", vim) : expected.Add("在线终端数：2个T1 T2 ")
            ' The reply is the terminal record's ToString. The check further down pins its format.
            run("cmdgetonly,T1", vim) : expected.Add(tm.IsContainsTerminal("T1").ToString)
            run("cmdgetonly,T9", vim) : expected.Add("没有找到...")
            run("cmdgetonly", vim) : expected.Add("请输入终端号...")
            ' A null vehicle manager, an unknown command and cmdtrack without a terminal ID all
            ' add no expected entry, so each must produce no reply.
            run("cmdgetmemo", Nothing)
            run("cmdunknown", vim)
            run("cmdtrack", vim)
            ' vehicleInfoCount is 1 because of the single entry added to vim above.
            run("cmdgetmemo", vim) : expected.Add("accMem:0,vehicleInfoCount:1")
            run("cmdtrack,T1", vim) : expected.Add("开始追踪:T1")
            ' Only T1 is tracked after "cmdtrack,T1". T1's bytes are forwarded as spaced
            ' upper-case hex ({&H7E,&H2,&HA} → "7E 02 0A"), and T2's bytes are not sent.
            track.BatchTrack("T1", New Byte() {&H7E, &H2, &HA})
            track.BatchTrack("T2", New Byte() {&H1})
            expected.Add("T1:7E 02 0A")
            For Each e As String In expected
                Assert.Equal(e, ReadText(peer, e))
            Next
            Assert.Contains("terminalID:T1,online:True,ip:10.0.0.1,port:7001", expected(1))
            ' Waits so that any stray reply has time to arrive, then requires nothing to be left
            ' unread.
            Threading.Thread.Sleep(200)
            Assert.Equal(0, peer.Available)
        End Using
        itcp.Close()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub GatewayEnvelopes_CarryTheirFields()
        ' ClassSendMsg fields serve as generic slots here. MyRemoteHostIP holds a phone number,
        ' memo text or card number. MyRecBytesTotal holds an enum's integer value. MySendInfoSeq
        ' holds a tag or a name.
        Dim sm As New ClassSendMsg
        SetPhoneAddr("T1", "13800138000", sm, SearchAddrType.Local)
        Assert.Equal({"T1", "13800138000"}, {sm.MyTerminalID, sm.MyRemoteHostIP})
        Assert.Equal(AckInfo.AckGetPosForMobile, sm.MyProtocolNo)
        Assert.Equal(CInt(SearchAddrType.Local), sm.MyRecBytesTotal)

        Dim memo As ClassSendMsg = SendMemoInfo("请到站,谢谢", "T1", EnumCommCmd.cmdtmsg, "tag1")
        Assert.Equal({"T1", "请到站,谢谢", "tag1"}, {memo.MyTerminalID, memo.MyRemoteHostIP, memo.MySendInfoSeq})
        Assert.Equal(AckInfo.AckDemoInfo, memo.MyProtocolNo)
        Assert.Equal(CInt(EnumCommCmd.cmdtmsg), memo.MyRecBytesTotal)
        ' An empty terminal ID yields Nothing instead of a message.
        Assert.Null(SendMemoInfo("x", "", EnumCommCmd.cmdtmsg))

        Dim card As New ClassSendMsg
        SendICCard("T1", EnumDriverWorkState.登签, card, "张三", "#12#34#")
        ' The "#" separators are stripped from the card number: "#12#34#" becomes "1234".
        Assert.Equal({"T1", "1234", "张三"}, {card.MyTerminalID, card.MyRemoteHostIP, card.MySendInfoSeq})
        Assert.Equal(AckInfo.AckCmdDriverCard, card.MyProtocolNo)
        Assert.Equal(CInt(EnumDriverWorkState.登签), card.MyRecBytesTotal)
        Dim half As New ClassSendMsg
        SendICCard("T2", EnumDriverWorkState.登签, half, "李四", Nothing)
        ' With a null card number, MyRemoteHostIP stays Nothing and the passed name is not stored,
        ' leaving MySendInfoSeq empty.
        Assert.Equal({"T2", Nothing, ""}, {half.MyTerminalID, half.MyRemoteHostIP, half.MySendInfoSeq})
    End Sub

    <Fact>
    Public Sub BroadcastAndVoiceCast_EncodePayloads()
        ' Both overloads address a fixed terminal ID of fifteen "0" characters. Text payloads are
        ' kept as given. Byte payloads become unseparated upper-case hex: {&HA,&HFF,&H0} →
        ' "0AFF00".
        Dim b1 As ClassSendMsg = SendBroadCastInfo("全体注意", EnumCommCmd.cmdVoiceAdv, 12, "t")
        Dim b2 As ClassSendMsg = SendBroadCastInfo(New Byte() {&HA, &HFF, &H0}, EnumCommCmd.cmdVoiceAdv, 12)
        For Each b As ClassSendMsg In {b1, b2}
            Assert.Equal("000000000000000", b.MyTerminalID)
            Assert.Equal(AckInfo.broadCastInfo, b.MyProtocolNo)
            Assert.Equal(CInt(EnumCommCmd.cmdVoiceAdv), b.MyRecBytesTotal)
            Assert.Equal(12, b.MyRemotePort)
        Next
        Assert.Equal({"全体注意", "t"}, {b1.MyRemoteHostIP, b1.MySendInfoSeq})
        Assert.Equal("0AFF00", b2.MyRemoteHostIP)
        ' A null byte payload yields Nothing.
        Assert.Null(SendBroadCastInfo(CType(Nothing, Byte()), EnumCommCmd.cmdVoiceAdv, 12))

        ' The plate number fills both MyTerminalID and Vno, and the address goes to Tag. The
        ' trailing bytes are stored in srcHexData as hex text ("0AFF"), GBK-encoded,
        ' GZip-compressed and then Base64-encoded.
        Dim v As ClassSendMsg = SendVoiceCastInfo("叫车", EnumCommCmd.cmdVoiceAdv, 7, 513, "13900000000", "浙A123", "西湖路", 12.5F, 88.25F, 3, New Byte() {&HA, &HFF})
        Assert.Equal({"浙A123", "浙A123", "叫车", "13900000000", "西湖路"}, {v.MyTerminalID, v.Vno, v.MyRemoteHostIP, v.MySendInfoSeq, v.Tag})
        Assert.Equal(AckInfo.voiceCastInfo, v.MyProtocolNo)
        Assert.Equal({CInt(EnumCommCmd.cmdVoiceAdv), 7, 513}, {v.MyRecBytesTotal, v.MyRemotePort, v.MyRecInterval})
        Assert.Equal({12.5, 88.25, 3.0}, {v.MyRecLatitude, v.MyRecLongtitude, CDbl(v.Distance)})
        ' Reverses that chain: Base64, then GZip, then GBK text.
        Using gz As New GZipStream(New MemoryStream(Convert.FromBase64String(v.srcHexData)), CompressionMode.Decompress), r As New StreamReader(gz, Gbk)
            Assert.Equal("0AFF", r.ReadToEnd())
        End Using
        ' A null byte array leaves srcHexData as an empty string.
        Assert.Equal("", SendVoiceCastInfo("x", EnumCommCmd.cmdVoiceAdv, 7, 1, "", "", "", 0, 0, 0, Nothing).srcHexData)
    End Sub

    ''' <summary>
    ''' Each row pins the exact text GetCmdStr builds for one command, sub-command, vehicle number
    ''' and add-vehicle flag. This includes forms with no trailing semicolon and the error
    ''' sub-command, which comes out empty.
    ''' </summary>
    <Theory>
    <InlineData(EnumCommCmd.cmdvmasend, EnumSubCmdType.begin, "A1", False, "cmdvmas,end,begin,A1;")>
    <InlineData(EnumCommCmd.cmdoffdlbatch, EnumSubCmdType.end, "A1", True, "cmdoffdl,end,A1;")>
    <InlineData(EnumCommCmd.cmdalertbatch, EnumSubCmdType.list, "A1", True, "cmdalert,nbatch,list,A1")>
    <InlineData(EnumCommCmd.cmdModiId, EnumSubCmdType.delete, "A1", False, "cmdmodiid,delete")>
    <InlineData(EnumCommCmd.cmdlnzips, EnumSubCmdType.error, "A1", True, "")>
    Public Sub CommandStrings_FollowTheTextProtocol(ByVal cmd As EnumCommCmd, ByVal subCmd As EnumSubCmdType, ByVal vno As String, ByVal addVno As Boolean, ByVal expected As String)
        Assert.Equal(expected, GetCmdStr(cmd, subCmd, vno, addVno))
        ' Both the ack form and the send-up form are the bare command and sub-command names,
        ' followed by a number and the data. The ack form uses the EnumACKResult member's integer
        ' value, 1 for this member.
        Dim head As String = GetCmdStr(cmd) & "," & GetSubCmdStr(subCmd)
        Assert.Equal(head & ",1,x;", GetCmdStr(cmd, subCmd, EnumACKResult.失败, "x"))
        Assert.Equal(head & ",12,x;", GetSendUpCmdStr(cmd, subCmd, 12, "x"))
    End Sub

    <Fact>
    Public Sub SeparatorEscaping_KeepsUserTextInsideItsField()
        Dim s As String = "a*b,c;d#e"
        ReplaceStrWithCaps(s)
        Assert.Equal("ab，c；d＃e", s)
        Dim v As New ClassVehicleInfo With {.VehicleNO = "浙A,1", .MemoInfo = "x;y*z"}
        ReplaceStrInVehicleInfo(v)
        Assert.Equal({"浙A，1", "x；yz"}, {v.VehicleNO, v.MemoInfo})

        Assert.Equal("a*b*c", ConvertListToStringSplitByStar(New List(Of String) From {"a", "b", "c"}))
        ' An empty item does not survive the round trip through the star-joined string.
        Assert.Equal({"a", "b"}, GetListFromStringSplitByStar(ConvertListToStringSplitByStar(New List(Of String) From {"a", "", "b"})).ToArray)
        Assert.Equal("", ConvertListToStringSplitByStar(New List(Of String)))
        ' The outer commas are trimmed and the run in the middle is shortened: ",a,,,b," becomes
        ' "a,,b".
        Assert.Equal("a,,b", FormatStringSplitByComma(",a,,,b,"))

        ' Inserts the splitter after every 3 characters. A shorter last chunk is kept: "abcdefg"
        ' becomes "abc|def|g".
        Assert.Equal("abc|def", SplitStringWithSplitter("abcdef", "|", 3))
        Assert.Equal("abc|def|g", SplitStringWithSplitter("abcdefg", "|", 3))
    End Sub

    <Fact>
    Public Sub SendMail_DeliversHtmlToTheSmtpServer()
        Dim port As Integer = FreePort()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "mail" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim psi As New ProcessStartInfo("/usr/bin/python3", String.Format("-m aiosmtpd -n -l 127.0.0.1:{0} -c aiosmtpd.handlers.Mailbox ""{1}""", port, Path.Combine(dir, "box"))) With {.UseShellExecute = False}
        Using smtpd As Process = Process.Start(psi)
            Try
                ' Polls for up to 20 seconds until the server accepts a TCP connection. After that
                ' the SocketException is rethrown.
                Dim limit As Date = Now.AddSeconds(20)
                Do
                    Try
                        Using c As New TcpClient("127.0.0.1", port)
                        End Using
                        Exit Do
                    Catch ex As SocketException
                        If Now > limit Then Throw
                        Threading.Thread.Sleep(100)
                    End Try
                Loop
                Dim attach As String = Path.Combine(dir, "报表.txt")
                File.WriteAllText(attach, "attached")
                ' Only the last recipient appears in X-RcptTo below, so the blank entry and the
                ' bare name are not delivered to. The attachment path is passed with backslash
                ' separators.
                Dim ok As Boolean = SendMail("127.0.0.1", port, "user", "pass", "from@example.com", New List(Of String) From {"", "nobody", "to@example.com"}, "日报 2024", "<html><b>你好</b></html>", attach.Replace("/", "\"))
                Assert.True(ok)
                ' A list with no usable recipient returns False and stores no message, which is
                ' why exactly one file is expected.
                Assert.False(SendMail("127.0.0.1", port, "user", "pass", "from@example.com", New List(Of String) From {"nobody"}, "s", "b"))

                Dim files() As String = Directory.GetFiles(Path.Combine(dir, "box", "new"))
                Assert.Single(files)
                Dim raw As String = File.ReadAllText(files(0), Encoding.ASCII)
                ' Returns group 1 of the first match. Singleline lets ".*?" span line breaks, and
                ' IgnoreCase tolerates header case.
                Dim m = Function(pattern As String) RegularExpressions.Regex.Match(raw, pattern, RegularExpressions.RegexOptions.Singleline Or RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
                Assert.Equal("to@example.com", m("X-RcptTo: (.*?)\r?\n"))
                ' The subject is Q-encoded gb2312 and the HTML body is quoted-printable gb2312.
                ' The attachment name is B-encoded UTF-8 and the attachment content is Base64.
                Assert.Equal("日报 2024", QuotedPrintable(m("Subject: =\?gb2312\?Q\?(.*?)\?=")))
                Assert.Equal("<html><b>你好</b></html>", QuotedPrintable(m("content-type: text/html; charset=gb2312\r?\ncontent-transfer-encoding: quoted-printable\r?\n\r?\n(.*?)\r?\n\r?\n--")))
                Assert.Equal("报表.txt", Encoding.UTF8.GetString(Convert.FromBase64String(m("filename=""=\?utf-8\?B\?(.*?)\?="""))))
                Assert.Equal("attached", Encoding.ASCII.GetString(Convert.FromBase64String(m("attachment;[^\n]*\r?\n\r?\n(.*?)\r?\n"))))
            Finally
                ' Runs even when an assertion fails, so the server process and the mailbox folder
                ' do not outlive the test.
                smtpd.Kill()
                smtpd.WaitForExit()
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub
End Class
