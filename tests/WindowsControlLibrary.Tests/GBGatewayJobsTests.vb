Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports WindowsControlLibrary.GBPlatform

Public Class GBGatewayJobsTests
    Implements IDisposable

    ''' <summary>
    ''' BcdBytes packs the twelve digits into the six SIM bytes of each header, and Down turns them
    ''' back into the same string through their hex form.
    ''' </summary>
    Private Const Sim As String = "013912345678"
    Private Shared ReadOnly Gbk As Encoding = Encoding.GetEncoding("GBK")
    Private ReadOnly listener As TcpListener
    ''' <summary>
    ''' Gateway side of the link: its socket receives what the terminal sends and carries every
    ''' downlink frame.
    ''' </summary>
    Private ReadOnly itcp As New TITCP("terminal")
    ''' <summary>
    ''' Terminal side of the loopback connection, accepted in the constructor.
    ''' </summary>
    Private ReadOnly peer As Socket
    Private ReadOnly track As New ClassTrackTidManager
    ''' <summary>
    ''' xUnit builds a new instance for every fact, so the manager, its pending sends and the serial
    ''' counter start fresh each time.
    ''' </summary>
    Private ReadOnly mgr As New ClassGBTerminalMsgManager(False)
    ''' <summary>
    ''' Incremented before each uplink frame, so the first frame of a test has serial 1.
    ''' </summary>
    Private serial As UShort = 0

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which is read back from LocalEndpoint to connect
    ''' the gateway side.
    ''' </summary>
    Public Sub New()
        listener = New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        itcp.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        peer = listener.AcceptSocket()
        ' Three-second receive timeouts make a missing frame fail the test instead of blocking it.
        peer.ReceiveTimeout = 3000
        itcp.Socket.ReceiveTimeout = 3000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        itcp.Close()
        peer.Close()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' A downlink frame after unescaping; Total and Index stay 0 unless the frame is split into
    ''' subpackages.
    ''' </summary>
    Private Class TermFrame
        Public MsgId As UShort
        Public SimCard As String
        Public Serial As UShort
        Public Total As UShort
        Public Index As UShort
        Public Body As Byte()
    End Class

    ''' <summary>
    ''' The header is the message id, an attribute word equal to the body length, the BCD SIM and
    ''' the serial; the check byte is the XOR of header and body, then 7E becomes 7D 02 and 7D
    ''' becomes 7D 01 before the 7E delimiters are added. badChecksum flips the lowest bit of the
    ''' check byte.
    ''' </summary>
    Private Function Frame(ByVal msgId As Integer, ByVal body() As Byte, Optional ByVal badChecksum As Boolean = False) As Byte()
        serial = CUShort(serial + 1)
        Dim data As List(Of Byte) = CatBytes(WordBytes(msgId), WordBytes(body.Length), BcdBytes(Sim), WordBytes(serial), body).ToList
        Dim cs As Byte = 0
        For Each b In data
            cs = cs Xor b
        Next
        data.Add(If(badChecksum, CByte(cs Xor 1), cs))
        Dim r As New List(Of Byte) From {&H7E}
        For Each b In data
            If b = &H7E Then
                r.Add(&H7D) : r.Add(2)
            ElseIf b = &H7D Then
                r.Add(&H7D) : r.Add(1)
            Else
                r.Add(b)
            End If
        Next
        r.Add(&H7E)
        Return r.ToArray
    End Function

    ''' <summary>
    ''' 28 bytes: alarm, status, latitude and longitude as four-byte words; altitude 12, speed and
    ''' direction 90 as two-byte words; then a six-byte BCD time.
    ''' </summary>
    Private Shared Function Position(ByVal alarm As Long, ByVal status As Long, ByVal lat As Long, ByVal lng As Long, ByVal speed As Integer, ByVal time As String) As Byte()
        Return CatBytes(DWordBytes(alarm), DWordBytes(status), DWordBytes(lat), DWordBytes(lng), WordBytes(12), WordBytes(speed), WordBytes(90), BcdBytes(time))
    End Function

    ' The terminal writes on its socket; the host reads the gateway side and hands each read to BatchRecData.
    Private Sub Up(ParamArray reads()() As Byte)
        ' Each argument is sent once and read in full before BatchRecData sees it, so it reaches
        ' the manager as exactly one read; tests split or merge frames by how they group bytes
        ' into arguments.
        For Each r In reads
            peer.Send(r)
            Dim buf(r.Length - 1) As Byte
            Dim got As Integer = 0
            While got < buf.Length
                got += itcp.Socket.Receive(buf, got, buf.Length - got, SocketFlags.None)
            End While
            ' Events and replies happen inside this call, so tests inspect their logs right after
            ' Up returns.
            mgr.BatchRecData(buf, itcp, Nothing, track, False)
        Next
    End Sub

    ''' <summary>
    ''' Bytes received over UDP are queued here, and Down consumes them before it reads the socket.
    ''' </summary>
    Private ReadOnly pending As New List(Of Byte)

    ''' <summary>
    ''' Reads one byte at a time, skipping anything before a 7E, and stops at the next 7E once at
    ''' least one byte lies between them.
    ''' </summary>
    Private Function Down() As TermFrame
        Dim raw As New List(Of Byte)
        Dim one(0) As Byte
        Do
            If pending.Count > 0 Then
                one(0) = pending(0) : pending.RemoveAt(0)
            ElseIf peer.Receive(one) = 0 Then
                Throw New IOException("closed")
            End If
            If raw.Count = 0 AndAlso one(0) <> &H7E Then Continue Do
            raw.Add(one(0))
        Loop Until raw.Count > 2 AndAlso one(0) = &H7E
        Dim data As New List(Of Byte)
        ' Delimiters are left out; 7D 02 becomes 7E and any other 7D pair becomes 7D, and a bare
        ' 7E inside the frame fails the test.
        For i As Integer = 1 To raw.Count - 2
            If raw(i) = &H7D Then
                data.Add(If(raw(i + 1) = 2, CByte(&H7E), CByte(&H7D)))
                i += 1
            Else
                Assert.NotEqual(CByte(&H7E), raw(i))
                data.Add(raw(i))
            End If
        Next
        ' The last byte must equal the XOR of all bytes before it.
        Dim cs As Byte = 0
        For i As Integer = 0 To data.Count - 2
            cs = cs Xor data(i)
        Next
        Assert.Equal(data(data.Count - 1), cs)
        Dim b() As Byte = data.ToArray
        Dim attr As Integer = b(2) * 256 + b(3)
        Dim f As New TermFrame With {.MsgId = CUShort(b(0) * 256 + b(1)), .SimCard = BitConverter.ToString(b, 4, 6).Replace("-", ""), .Serial = CUShort(b(10) * 256 + b(11))}
        Dim pos As Integer = 12
        ' Bit 0x2000 of the attribute marks a subpackaged frame, which adds total and index words
        ' and moves the body to offset 16.
        If (attr And &H2000) <> 0 Then
            f.Total = CUShort(b(12) * 256 + b(13))
            f.Index = CUShort(b(14) * 256 + b(15))
            pos = 16
        End If
        ' The body excludes the trailing check byte, and its length must match the low ten bits of
        ' the attribute.
        f.Body = b.Skip(pos).Take(b.Length - 1 - pos).ToArray
        Assert.Equal(attr And &H3FF, f.Body.Length)
        Return f
    End Function

    ''' <summary>
    ''' True when nothing arrives within 300 ms, either by timeout or on a closed socket; a byte
    ''' that does arrive is consumed and the result is False.
    ''' </summary>
    Private Function NoMoreDown() As Boolean
        peer.ReceiveTimeout = 300
        Try
            Dim one(0) As Byte
            ' Queued UDP bytes count as more downlink data.
            Return pending.Count = 0 AndAlso peer.Receive(one) = 0
        Catch ex As SocketException
            Return True
        Finally
            ' Restored so that later reads wait the full three seconds.
            peer.ReceiveTimeout = 3000
        End Try
    End Function

    <Fact>
    Public Sub Uplink_EachMessageRaisesItsEventWithTheFieldsSent()
        Dim log As New List(Of String)
        ' Every handler appends to one log in the order the events are raised, and the whole log
        ' is compared against one expected array at the end.
        AddHandler mgr.recTerminalRegMsg, Sub(o, cr, mc) log.Add($"reg {cr.SYID} {cr.XYID} {cr.ManufacturerID} {cr.TerminalModel} {cr.Terminalid} {CInt(cr.CarColor)} {cr.CarNo} {mc.SimCard}")
        AddHandler mgr.recTerminalJianQuan, Sub(o, pass, mc) log.Add("auth " & pass)
        AddHandler mgr.recTerminalHeart, Sub(o, mc) log.Add("heart " & mc.SerialNo)
        AddHandler mgr.recTerminalNormalAck, Sub(o, mc, na) log.Add($"ack {na.SerialNo} {CInt(na.AckSN):X4} {na.Result}")
        AddHandler mgr.recTerminalBasicPositionInfo, Sub(e, p, mc, needAck, batch, body, ori) log.Add($"pos {CInt(mc.MsgID):X4} {p.AlertFlag.ToInt} {p.Status.ACC状态} {p.Status.定位状态} {p.Lat} {p.Lng} {p.Speed} {p.DateBCD} {needAck = EnumGBIsNeedAck.需要确认} {batch}")
        AddHandler mgr.recDriverInfo, Sub(o, ws, rs, d, mc) log.Add($"driver {ws} {rs} {d.DriverName} {d.DriverZhengShu} {d.zhengShuOrg} {d.DriverCardId} {d.endDate:yyyyMMdd}")
        AddHandler mgr.recYunDanData, Sub(o, mc, data) log.Add("yundan " & Gbk.GetString(data))
        AddHandler mgr.recZipDataUpload, Sub(o, mc, data, s) log.Add("zip " & s)
        AddHandler mgr.recDataTransmitUpload, Sub(o, mc, t, data) log.Add($"trans {CInt(t):X2} {BitConverter.ToString(data)}")
        AddHandler mgr.recTxtMsgUpload, Sub(o, mc, t, s) log.Add($"text {CInt(t)} {s}")
        AddHandler mgr.recVoiceUpload, Sub(o, mc, c, s) log.Add($"voice {c} {s}")
        AddHandler mgr.recAVResourceList, Sub(o, mc, l) log.Add("res " & String.Join(";", l.Select(Function(r) $"{r.logicalChannelID} {r.startTime:yyMMddHHmmss} {r.endTime:HHmmss} {r.positionAlertFlag.ToInt} {r.resourceType} {r.codeStreamType} {r.memoryType} {r.fileSize}")))
        AddHandler mgr.recPassengerCount, Sub(o, mc, s, e, onCar, offCar) log.Add($"passenger {s:yyMMddHHmmss} {e:HHmmss} {onCar} {offCar}")
        AddHandler mgr.recFileUploadFinish, Sub(o, mc, sn, r) log.Add($"upload {sn} {r}")
        AddHandler mgr.recTerminalUpdateResult, Sub(o, m, r) log.Add($"update {m} {r}")
        AddHandler mgr.recTaxiRunningInfoUpload, Sub(o, mc, data, t) log.Add($"taxi {t.vehicleNo} {t.yingYunZheng} {t.zhiGeZheng} {t.beginDate:yyMMddHHmm} {t.endDate:HHmm} {t.countDistance} {t.loadOffDistance} {t.extendFei} {t.weiTimeSecond} {t.tradeFei} {t.currentCarNumber} {t.tradeType} {t.yingYunID} {t.pingJiaID} {t.pingJia} {t.dianZhaoID} {t.startLat} {t.endLng}")
        Dim errors As New List(Of String)
        ' The error event receives the raw bytes of the rejected frame.
        AddHandler mgr.RecErrorPacket, Sub(o, rec, tcp, ori) errors.Add(BitConverter.ToString(ori))

        ' Status 3 sets both low bits, which the events report as ACC 开 and 已定位.
        Dim pos1() As Byte = Position(0, 3, 34760000, 113650000, 600, "261215083000")
        Dim gz As New MemoryStream
        Using z As New GZipStream(gz, CompressionMode.Compress, True)
            Dim t() As Byte = Gbk.GetBytes("压缩的内容")
            z.Write(t, 0, t.Length)
        End Using
        ' The ten-byte gzip header is dropped, and the manager is expected to turn the rest back
        ' into the GBK text.
        Dim zipped() As Byte = gz.ToArray.Skip(10).ToArray
        ' The expected taxi line shows how the BCD fields read: 000123 as 12.3, 0045 as 4.5,
        ' 000020 as 2, 0130 as 90 and 000456 as 45.6.
        Dim taxiTail() As Byte = CatBytes(Encoding.ASCII.GetBytes("A12345"), Encoding.ASCII.GetBytes("YY01".PadRight(16, ChrW(0))), Encoding.ASCII.GetBytes("ZG02".PadRight(19, ChrW(0))),
                                     BcdBytes("2612150800"), BcdBytes("0830"), BcdBytes("000123"), BcdBytes("0045"), BcdBytes("000020"), BcdBytes("0130"), BcdBytes("000456"), DWordBytes(7), {1}, {0})
        ' Serials follow frame order, so the heartbeat, third here, logs serial 3; the batch
        ' 0x0704 carries two positions of 28 bytes, each with a length prefix, and 0x0201 puts the
        ' serial it answers in front of pos1.
        Up(Frame(&H100, CatBytes(WordBytes(41), WordBytes(100), Gbk.GetBytes("MAKER"), Gbk.GetBytes("MODEL-X".PadRight(20, ChrW(0))), Gbk.GetBytes("T000001"), {1}, Gbk.GetBytes("豫A12345"))),
           Frame(&H102, Gbk.GetBytes("AUTH-01")),
           Frame(&H2, {}),
           Frame(&H1, CatBytes(WordBytes(7), WordBytes(&H8103), {0})),
           Frame(&H200, pos1),
           Frame(&H704, CatBytes(WordBytes(2), {0}, WordBytes(28), Position(1, 1, 1, 2, 3, "261215070000"), WordBytes(28), Position(0, 2, 4, 5, 6, "261215071000"))),
           Frame(&H201, CatBytes(WordBytes(5), pos1)),
           Frame(&H702, CatBytes({1}, BcdBytes("261215080000"), {0}, {4}, Gbk.GetBytes("张三"), Gbk.GetBytes("ZGZ0001".PadRight(20, ChrW(0))), {4}, Gbk.GetBytes("交通"), BcdBytes("20301231"))),
           Frame(&H702, CatBytes({4}, Gbk.GetBytes("李四"), Gbk.GetBytes("ID0002".PadRight(20, ChrW(0))), Gbk.GetBytes("CERT0002".PadRight(40, ChrW(0))), {4}, Gbk.GetBytes("运管"))),
           Frame(&H701, CatBytes(DWordBytes(4), Gbk.GetBytes("运单"))),
           Frame(&HB05, CatBytes(pos1, Position(0, 3, 34770000, 113660000, 0, "261215083000"), DWordBytes(11), DWordBytes(22), {1}, {0, 0}, DWordBytes(33), taxiTail)),
           Frame(&H901, CatBytes(DWordBytes(zipped.Length), zipped)),
           Frame(&H900, CatBytes({&H41}, {&H7E, &H7D, 1})),
           Frame(&HF005, CatBytes({1}, Gbk.GetBytes("你好"))),
           Frame(&HF002, CatBytes({6}, {1})),
           Frame(&HF002, CatBytes({0}, BcdBytes("0139123456"), BcdBytes("00000000000000000777"), {3, 1, 4, 0, 9}, Gbk.GetBytes("127.0.0.1"), WordBytes(9000))),
           Frame(&H1205, CatBytes(WordBytes(9), DWordBytes(1), {2}, BcdBytes("261215080000"), BcdBytes("261215090000"), DWordBytes(0), DWordBytes(4), {2}, {1}, {1}, DWordBytes(1000))),
           Frame(&H1005, CatBytes(BcdBytes("261215080000"), BcdBytes("261215090000"), WordBytes(5), WordBytes(3))),
           Frame(&H1206, CatBytes(WordBytes(12), {0})),
           Frame(&H108, {0, 1}),
           Frame(&H2, {}, badChecksum:=True))

        ' Two 0x0702 layouts are used: the first starts with status 1 and logs 登签 with an end
        ' date; the second starts with the name length and logs 身份上报, and its unset end date
        ' prints as 00010101.
        Assert.Equal(New String() {
            "reg 41 100 MAKER MODEL-X T000001 1 豫A12345 " & Sim,
            "auth AUTH-01",
            "heart 3",
            "ack 7 8103 成功_确认",
            "pos 0200 0 开 已定位 34760000 113650000 600 261215083000 True False",
            "pos 0704 1 开 未定位 1 2 3 261215070000 False True",
            "pos 0704 0 关 已定位 4 5 6 261215071000 True True",
            "pos 0201 0 开 已定位 34760000 113650000 600 261215083000 True False",
            "driver 登签 IC卡读卡成功 张三 ZGZ0001 交通  20301231",
            "driver 身份上报 IC卡读卡成功 李四 CERT0002 运管 ID0002 00010101",
            "yundan 运单",
            "taxi A12345 YY01 ZG02 2612150800 0830 12.3 4.5 2 90 45.6 7 1 11 22 1 33 34760000 113660000",
            "zip 压缩的内容",
            "trans 41 7E-7D-01",
            "text 1 你好",
            "voice 禁止呼入 失败",
            "voice 对讲参数上传 用户ID:0139123456，终端ID:00000000000000000777，对讲频道:3，频道锁定:已锁定，监听频道:4，监听状态:监听中，服务器地址:127.0.0.1，端口:9000",
            "res 2 261215080000 090000 4 视频 主码流 主存储器 1000",
            "passenger 261215080000 090000 5 3",
            "upload 12 成功_确认",
            "update 终端 失败"}, log.ToArray)
        ' Only the frame with the bad check byte is reported, and the heartbeat inside it raises
        ' no event.
        Assert.Single(errors)
    End Sub

    <Fact>
    Public Sub Downlink_FramesReachTheTerminalOverTcpUdpAndTheTerminalManager()
        ' Replies are sent from inside the handlers while BatchRecData runs; the password KEY~}
        ' holds the bytes 7E and 7D, so the 0x8100 reply has to be escaped.
        AddHandler mgr.recTerminalRegMsg, Sub(o, cr, mc) mgr.TerminalRegisterACK(mc, New ClassGBTerminalRegisterAck With {.SerialNo = mc.SerialNo, .Result = EnumTerminalRegisterACKResult.成功, .Pwd = "KEY~}"})
        AddHandler mgr.recTerminalHeart, Sub(o, mc) mgr.SendNormalACKToTerminal(mc, mc.SerialNo, mc.MsgID, EnumACKResult.成功_确认)
        ' Registration has serial 1 and the heartbeat serial 2; 0x0004 asks for the platform time
        ' and is answered without any handler.
        Up(Frame(&H100, CatBytes(WordBytes(41), WordBytes(100), Gbk.GetBytes("MAKER"), New Byte(19) {}, Gbk.GetBytes("T000001"), {1}, Gbk.GetBytes("A1"))), Frame(&H2, {}), Frame(&H4, {}))
        Dim f As TermFrame = Down()
        Assert.Equal(Of UShort)(&H8100, f.MsgId)
        Assert.Equal(Sim, f.SimCard)
        ' The register reply body is the answered serial, result 0 and the password.
        Assert.Equal(CatBytes(WordBytes(1), {0}, Gbk.GetBytes("KEY~}")), f.Body)
        f = Down()
        Assert.Equal(Of UShort)(&H8001, f.MsgId)
        ' The general reply carries the heartbeat's serial 2, its message id 0x0002 and result 0.
        Assert.Equal(CatBytes(WordBytes(2), WordBytes(2), {0}), f.Body)
        f = Down()
        Assert.Equal(Of UShort)(&H8004, f.MsgId)
        ' The 0x8004 body is the current time in six BCD bytes, read here through its hex text.
        Dim sent As Date = Date.ParseExact(BitConverter.ToString(f.Body).Replace("-", ""), "yyMMddHHmmss", Nothing)
        Assert.InRange((Now - sent).TotalSeconds, -1, 5)

        ' 2100 bytes cycle through 7C to 7F, so both bytes that need escaping appear in every
        ' subpackage.
        Dim big(2099) As Byte
        For i As Integer = 0 To big.Length - 1
            big(i) = CByte(&H7C + i Mod 4)
        Next
        ' Bodies over 1000 bytes are split into 1000, 1000 and 100 bytes, numbered from 1 with a
        ' total of 3; joined again they give the 2100 bytes.
        mgr.BatchSendMsg(EnumGBMsgDefine.数据下行透传, Sim, big, itcp, EnumGBIsNeedAck.不用确认, Nothing, Nothing, 0)
        Dim joined As New List(Of Byte)
        For i As Integer = 1 To 3
            f = Down()
            Assert.Equal(Of UShort)(&H8900, f.MsgId)
            Assert.Equal(3, CInt(f.Total))
            Assert.Equal(i, CInt(f.Index))
            Assert.Equal(If(i < 3, 1000, 100), f.Body.Length)
            joined.AddRange(f.Body)
        Next
        Assert.Equal(big, joined.ToArray)

        ' The interval of 30 goes out as a word and the validity of 3600 as a four-byte word.
        mgr.CmdPositionTrack(Sim, itcp, Nothing, Nothing, 0, 30, 3600)
        f = Down()
        Assert.Equal(Of UShort)(&H8202, f.MsgId)
        Assert.Equal(CatBytes(WordBytes(30), DWordBytes(3600)), f.Body)

        Dim udpPort As Integer
        Using udpPeer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpPort = CType(udpPeer.Client.LocalEndPoint, IPEndPoint).Port
            ' With no TCP connection the frame goes as a datagram to the given address, and its
            ' bytes are queued for Down to parse.
            Dim server As New ClassUdpServer(0)
            Try
                mgr.CmdDataDownLoadTransMit(Sim, Nothing, EnumGBDataTransType.串口1透传, {1, 2, 3}, server, "127.0.0.1", udpPort)
                udpPeer.Client.ReceiveTimeout = 3000
                Dim from As IPEndPoint = Nothing
                pending.AddRange(udpPeer.Receive(from))
                f = Down()
                Assert.Equal(Of UShort)(&H8900, f.MsgId)
                ' The 0x8900 body is the transfer type byte 0x41 followed by the data.
                Assert.Equal(New Byte() {&H41, 1, 2, 3}, f.Body)
                Dim road As New ClassRoad With {.RoadID = 8}
                road.Points.Add(New ClassRoad.ClassRoadPoint With {.PointID = 1, .SectionID = 1, .Lat = 34000001, .Lng = 113000001, .Width = 20})
                mgr.CmdBatchRoadSet(road, Sim, Nothing, server, "127.0.0.1", udpPort)
                pending.AddRange(udpPeer.Receive(from))
                ' A road with one point fits in one frame, whose body is the road's own
                ' serialisation.
                Assert.Equal(road.ToBytes, Down().Body)
            Finally
                server.Close()
            End Try
        End Using

        Dim tm As New ClassTerminalManager
        ' The terminal manager maps the SIM to the gateway connection, and CmdRecordMultiMedia
        ' sends through that connection.
        tm.UpDateVehicle(Sim, itcp, EnumIsValideGps.有定位, EnumTerminalLoginMode.普通通知, "113.65", "34.76")
        Dim crc As New ClassCrcSendByte(10)
        mgr.CmdRecordMultiMedia(Sim, tm, crc, EnumRecordAction.开始录音, 60, EnumSaveFlag.保存, EnumSampleRate._8K)
        f = Down()
        Assert.Equal(Of UShort)(&H8804, f.MsgId)
        ' The body is action 1, duration 60 as a word, save flag 1 and sample rate 0.
        Assert.Equal(CatBytes({1}, WordBytes(60), {1, 0}), f.Body)
        ' The sent frame is kept in the ClassCrcSendByte passed in, awaiting its ack.
        Assert.Equal(1, crc.GetCrcListCount)
    End Sub

    ''' <summary>
    ''' A general reply to a downlink frame: its serial, its message id and result 0.
    ''' </summary>
    Private Function Ack(ByVal f As TermFrame) As Byte()
        Return Frame(&H1, CatBytes(WordBytes(f.Serial), WordBytes(f.MsgId), {0}))
    End Function

    <Fact>
    Public Sub Acks_NeedAckFramesWaitForTheirAckAndRouteGoesOnePacketPerAck()
        Dim positions As Integer = 0
        AddHandler mgr.recTerminalBasicPositionInfo, Sub(e, p, mc, needAck, batch, body, ori) positions += 1
        ' Both commands need an ack, and the second goes out at once while the first is still
        ' pending.
        mgr.CmdTerminalCut(ClassGBVehicleControlFlag.车门控制.车门加锁, Sim, itcp, Nothing, Nothing, 0)
        Dim cut As TermFrame = Down()
        mgr.CmdQueryPosition(Sim, itcp, Nothing, Nothing, 0)
        Dim query As TermFrame = Down()
        Assert.Equal(Of UShort)(&H8500, cut.MsgId)
        Assert.Equal(Of UShort)(&H8201, query.MsgId)
        ' Both stay in the manager's ack list and send cache until they are answered.
        Assert.Equal(2, mgr.GetCrcListCount)
        Assert.Equal("2", mgr.getSendCacheCount)
        Assert.Contains("车辆控制", mgr.GetSendCacheDetails)

        ' Any uplink frame received while acks are pending makes the manager resend the oldest one
        ' with its first serial and body.
        Up(Frame(&H200, Position(0, 0, 1, 2, 3, "261215080000")))
        Dim again As TermFrame = Down()
        Assert.Equal(cut.Serial, again.Serial)
        Assert.Equal(cut.Body, again.Body)

        ' The 0x0500 reply carries the control command's serial, which clears that command; the
        ' query still pending is then resent with its own serial.
        Up(Frame(&H500, CatBytes(WordBytes(cut.Serial), Position(0, 0, 1, 2, 3, "261215080001"))))
        again = Down()
        Assert.Equal(Of UShort)(&H8201, again.MsgId)
        Assert.Equal(query.Serial, again.Serial)
        Assert.Equal(1, mgr.GetCrcListCount)
        Assert.Equal("1", mgr.getSendCacheCount)

        ' Acking the query empties both lists; the two position events come from the 0x0200 frame
        ' and from the position inside 0x0500.
        Up(Ack(query))
        Assert.Equal(0, mgr.GetCrcListCount)
        Assert.Equal("0", mgr.getSendCacheCount)
        Assert.Equal(2, positions)
        ' Nothing is resent once every command is acked.
        Assert.True(NoMoreDown())

        Dim road As New ClassRoad With {.RoadID = 9}
        For i As Integer = 1 To 60
            road.Points.Add(New ClassRoad.ClassRoadPoint With {.PointID = i, .SectionID = i, .Lat = 34000000 + i, .Lng = 113000000 + i, .Width = 20})
        Next
        ' Sixty points need two frames; the second goes out only after the first is acked, and the
        ' two bodies joined give the road's serialisation.
        mgr.CmdBatchRoadSet(road, Sim, itcp, Nothing, Nothing, 0)
        Dim first As TermFrame = Down()
        Assert.Equal(Of UShort)(&H8606, first.MsgId)
        Assert.Equal(1, CInt(first.Index))
        Assert.True(NoMoreDown())
        Up(Ack(first))
        Dim second As TermFrame = Down()
        Assert.Equal(2, CInt(second.Index))
        Assert.Equal(road.ToBytes, first.Body.Concat(second.Body).ToArray)
        Up(Ack(second))
        Assert.True(NoMoreDown())
        Assert.Equal("0", mgr.getSendCacheCount)
    End Sub

    ''' <summary>
    ''' A 0xF001 reply echoes the frame's serial and message id, a result, and body bytes 0 and 2,
    ''' which hold the ad type and the block index.
    ''' </summary>
    Private Function AdAck(ByVal f As TermFrame, ByVal result As Byte) As Byte()
        Return Frame(&HF001, CatBytes(WordBytes(f.Serial), WordBytes(f.MsgId), {result}, {f.Body(0)}, {f.Body(2)}))
    End Function

    <Fact>
    Public Sub Ads_OneBlockPerAckToTheLastThenTheNextTextAndTtsItems()
        Dim acks As New List(Of String)
        AddHandler mgr.recVoiceAdvAck, Sub(o, mc, r, i, t) acks.Add($"{t} {i} {r}")
        ' 401 characters take 1203 bytes in UTF-8 and go out as three blocks; each block header is
        ' type 1, block count 3, a block index from 0 and the content length as a word.
        Dim text As String = New String("广"c, 200) & New String("告"c, 200) & "尾"
        mgr.CmdSendAdvMsgToTerminal(EnumAdvType.文本信息, text, Sim, itcp, Nothing, Nothing, 0, "")
        Dim got As New List(Of Byte)
        For i As Integer = 0 To 2
            Dim f As TermFrame = Down()
            Assert.Equal(Of UShort)(&HF005, f.MsgId)
            Assert.Equal(New Byte() {1, 3, CByte(i)}, f.Body.Take(3).ToArray)
            Assert.Equal(f.Body.Length - 5, f.Body(3) * 256 + f.Body(4))
            got.AddRange(f.Body.Skip(5))
            If i = 1 Then
                ' A failure reply to block 1 makes the same block go out again unchanged before
                ' the next block is sent.
                Up(AdAck(f, 1))
                Dim resent As TermFrame = Down()
                Assert.Equal(f.Body, resent.Body)
                f = resent
            End If
            ' Each block is sent only after the previous block is acked.
            Up(AdAck(f, 0))
        Next
        ' Joining the block contents gives back the text in UTF-8.
        Assert.Equal(text, Encoding.UTF8.GetString(got.ToArray))
        Assert.True(NoMoreDown())

        mgr.CmdSendAdvMsgToTerminal(EnumAdvType.文本信息, "第二条", Sim, itcp, Nothing, Nothing, 0, "")
        Dim second As TermFrame = Down()
        ' A short text fits in one block: count 1, index 0, and length 9 for three characters of
        ' three UTF-8 bytes each.
        Assert.Equal(CatBytes({1, 1, 0}, WordBytes(9), Encoding.UTF8.GetBytes("第二条")), second.Body)
        Up(AdAck(second, 0))

        ' 电话通知 items are split at the comma and sent one after another, GBK encoded, each followed
        ' by the 存储位置 property holding its item index as a two-byte value.
        mgr.CmdSendAdvMsgToTerminal(EnumAdvType.电话通知, "甲,乙", Sim, itcp, Nothing, Nothing, 0, "")
        For i As Integer = 0 To 1
            Dim f As TermFrame = Down()
            Assert.Equal(CatBytes({2, 1, 0}, WordBytes(2), Gbk.GetBytes(If(i = 0, "甲", "乙")), {CByte(EnumAdvExtProperty.存储位置), 2}, WordBytes(i)), f.Body)
            Up(AdAck(f, 0))
        Next
        Assert.True(NoMoreDown())
        Assert.Equal("0", mgr.getSendCacheCount)
        ' The ack event is raised for failures too, with type, block index and result; both phone
        ' items report index 0 because each is a single block.
        Assert.Equal(New String() {"文本信息 0 成功_确认", "文本信息 1 失败", "文本信息 1 成功_确认", "文本信息 2 成功_确认", "文本信息 0 成功_确认", "电话通知 0 成功_确认", "电话通知 0 成功_确认"}, acks.ToArray)
    End Sub

    <Fact>
    Public Sub Framing_SplitAndMergedReadsEscapesAndBadChecksum()
        Dim bodies As New List(Of String)
        AddHandler mgr.recDataTransmitUpload, Sub(o, mc, t, data) bodies.Add($"{mc.SerialNo} {BitConverter.ToString(data)}")
        Dim errors As Integer = 0
        AddHandler mgr.RecErrorPacket, Sub(o, rec, tcp, ori) errors += 1
        ' Frame a holds both 7E and 7D in its body, and b holds the literal bytes 7D 02, which
        ' must come back as such rather than as 7E.
        Dim a() As Byte = Frame(&H900, {&H41, &H7E, &H7D, &H7E})
        Dim b() As Byte = Frame(&H900, {&H41, &H7D, 2})
        Dim c() As Byte = Frame(&H900, {&H41, 1})
        Dim bad() As Byte = Frame(&H900, {&H41, 9}, badChecksum:=True)
        ' The cut falls right after the first 7D escape byte of a, splitting a frame inside an
        ' escape pair.
        Dim cut As Integer = Array.IndexOf(a, CByte(&H7D), 1) + 1
        ' Three reads: part of a; then the rest of a, all of b and the start of c; then the rest
        ' of c plus the bad frame, so frames must be reassembled across reads.
        Up(a.Take(cut).ToArray, a.Skip(cut).Concat(b).Concat(c.Take(3)).ToArray, c.Skip(3).Concat(bad).ToArray)
        ' The same three frames in a single read, so their serials repeat as 1, 2 and 3.
        Up(CatBytes(a, b, c))
        Assert.Equal(New String() {"1 7E-7D-7E", "2 7D-02", "3 01", "1 7E-7D-7E", "2 7D-02", "3 01"}, bodies.ToArray)
        ' Only the bad frame, serial 4, is counted as an error.
        Assert.Equal(1, errors)
    End Sub

    <Fact>
    Public Sub Offline_BodiesHaveTheStandardLayoutAndReadBack()
        Dim t0 As New Date(2026, 12, 15, 8, 0, 0)
        Dim ftp As New ClassGBAVFtpUpload With {.ip = "10.1.1.1", .port = 21, .userName = "u", .pass = "pw", .ftpDir = "/v", .logicalChannel = EnumGBAVLogicalChannelID.驾驶员,
            .startTime = t0, .endTime = t0.AddHours(1), .avResourceType = EnumGBVideoResourceType.视频, .codeStreamType = EnumGBVideoResourceCodeStreamType.子码流, .storePosition = EnumGBVideoResourceMemoryType.主存储器}
        ftp.positionAlertFlag.FromInt(5)
        ftp.videoAlertFlag.视频信号遮挡报警 = EnumGBIsBitAlert.是
        ftp.SetExecuteCondition(EnumGBAVExecuteCondition.LAN)
        ' Each string is preceded by a length byte; then come the logical channel, the BCD start
        ' and end, the video alarm word 2 ahead of the position alarm word 5, and one byte each
        ' for resource type, stream type, storage and execute condition.
        Assert.Equal(CatBytes({8}, Gbk.GetBytes("10.1.1.1"), WordBytes(21), {1}, Gbk.GetBytes("u"), {2}, Gbk.GetBytes("pw"), {2}, Gbk.GetBytes("/v"), {1},
                         BcdBytes("261215080000"), BcdBytes("261215090000"), DWordBytes(2), DWordBytes(5), {2, 2, 1, 2}), ftp.ToBytes)

        Dim playback As New ClassGBVideoRecordPlaybackReq With {.serverIp = "10.1.1.2", .tcpPort = 7000, .udpPort = 7001, .logicalChannelID = EnumGBAVLogicalChannelID.驾驶员,
            .dataType = EnumGBVideoTransDataType.视频, .codeStreamType = EnumGBVideoResourceCodeStreamType.子码流, .memoryType = EnumGBVideoResourceMemoryType.灾备存储器,
            .playBackMode = EnumGBVideoPlayBackMode.快进回放, .playSpeed = EnumGBVideoPlaySpeed.四倍, .startTime = t0, .endTime = t0.AddMinutes(5)}
        ' After the IP length and text come the TCP and UDP ports, six one-byte settings and the
        ' two BCD times.
        Assert.Equal(CatBytes({8}, Gbk.GetBytes("10.1.1.2"), WordBytes(7000), WordBytes(7001), {1, 1, 2, 2, 1, 3}, BcdBytes("261215080000"), BcdBytes("261215080500")), playback.ToBytes)

        Dim query As New ClassGBVideoResourcesListFormatReq With {.logicalChannelID = 3, .startTime = t0, .endTime = t0.AddDays(1), .resourceType = EnumGBVideoResourceType.音频,
            .codeStreamType = EnumGBVideoResourceCodeStreamType.主码流, .memoryType = EnumGBVideoResourceMemoryType.灾备存储器}
        query.positionAlertFlag.FromInt(&H80000001L)
        query.videoAlertFlag.视频信号丢失报警 = EnumGBIsBitAlert.是
        Dim queryBytes() As Byte = query.ToBytes
        Assert.Equal(CatBytes({3}, BcdBytes("261215080000"), BcdBytes("261216080000"), DWordBytes(1), DWordBytes(&H80000001L), {1, 1, 2}), queryBytes)
        Dim back As New ClassGBVideoResourcesListFormatReq
        ' FromBytes reads the layout back, and writing it again reproduces the same bytes.
        Assert.True(back.FromBytes(queryBytes))
        Assert.Equal(queryBytes, back.ToBytes)

        ' A serial of 40000 still fits in the two-byte field.
        Dim regAck As New ClassGBTerminalRegisterAck With {.SerialNo = 40000, .Result = EnumTerminalRegisterACKResult.成功, .Pwd = "AUTH"}
        Dim regBack As New ClassGBTerminalRegisterAck
        Assert.True(regBack.FromBytes(New ClassGBMsgContent With {.Msgbody = regAck.ToBytes}))
        Assert.Equal(CatBytes(WordBytes(40000), {0}, Gbk.GetBytes("AUTH")), regAck.ToBytes)
        Assert.Equal("40000 成功 AUTH", $"{regBack.SerialNo} {regBack.Result} {regBack.Pwd}")
    End Sub

    <Fact>
    Public Sub Offline_GeneratedPositionParsesBackAndAQuestionFindsItsAnswer()
        Dim got As String = Nothing
        AddHandler mgr.recTerminalBasicPositionInfo, Sub(e, p, mc, needAck, batch, b, ori) got = $"{mc.SimCard} {mc.SerialNo} {p.AlertFlag.ToInt} {p.Status.GetPositionStatus} {p.Lat} {p.Lng} {p.Speed} {p.DateBCD}"
        ' The body generated from these fields is parsed back through the full uplink path.
        Dim bpi As New ClassGBBasicPositionInfo With {.Lat = 34760000, .Lng = 113650000, .Speed = 450, .DateBCD = "261215083000"}
        bpi.AlertFlag.FromInt(2)
        bpi.Status.FromLong(3, False)
        Dim body() As Byte = bpi.ToBytes
        Assert.Equal(28, body.Length)
        ' GenerateBasicPosition wraps the body in a complete uplink frame for the given SIM and
        ' serial 777.
        Up(mgr.GenerateBasicPosition(body, Sim, 777))
        Assert.Equal($"{Sim} 777 2 3 34760000 113650000 450 261215083000", got)

        Dim qd As New ClassGBQuestionDownload
        qd.Add("去哪里?", New ClassGBTextMsgFlag With {.终端显示器显示 = EnumGBEnableState.启用})
        qd.AddAnswer(1, "机场")
        qd.AddAnswer(2, "车站")
        mgr.CmdQuestionDownload(qd, Sim, itcp, Nothing, Nothing, 0)
        Dim f As TermFrame = Down()
        Assert.Equal(Of UShort)(&H8302, f.MsgId)
        ' The flag byte 4 comes from 终端显示器显示; then come the question length (7 GBK bytes), the
        ' question, and for each answer its id, a length word and the text.
        Assert.Equal(CatBytes({4, 7}, Gbk.GetBytes("去哪里?"), {1}, WordBytes(4), Gbk.GetBytes("机场"), {2}, WordBytes(4), Gbk.GetBytes("车站")), f.Body)
        ' Answers are matched to the question through the serial of the frame that carried it.
        qd.SerialNoForAck = f.Serial
        Assert.Equal("车站", mgr.CmdGetQuestionAnswer(CatBytes(WordBytes(f.Serial), {2})).AnswerContent)
        ' The same answer id is returned only once, while another answer to the same question is
        ' still found.
        Assert.Null(mgr.CmdGetQuestionAnswer(CatBytes(WordBytes(f.Serial), {2})))
        Assert.Equal("机场", mgr.CmdGetQuestionAnswer(CatBytes(WordBytes(f.Serial), {1})).AnswerContent)
    End Sub
End Class
