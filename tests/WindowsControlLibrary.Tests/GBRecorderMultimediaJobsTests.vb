Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports WindowsControlLibrary.GBPlatform

''' <summary>
''' xUnit builds a new instance for each test and disposes it afterwards. So every test gets its own
''' loopback connection: itcp is the terminal side, and peer is the platform side that Down reads
''' from.
''' </summary>
Public Class GBRecorderMultimediaJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Twelve digits: Down renders the six header bytes as hex and compares them with this string.
    ''' </summary>
    Private Const Sim As String = "013912345678"
    Private Shared ReadOnly Gbk As Encoding = Encoding.GetEncoding("GBK")
    Private ReadOnly listener As TcpListener
    Private ReadOnly itcp As New TITCP("terminal")
    Private ReadOnly peer As Socket

    Public Sub New()
        ' Port 0 lets the OS choose a free port; the chosen port is read back from LocalEndpoint
        ' for the Connect call.
        listener = New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        itcp.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        ' The listener is already started, so the pending connection is queued and AcceptSocket
        ' returns it.
        peer = listener.AcceptSocket()
        ' A 3000 ms timeout makes a missing frame fail the test instead of blocking Receive
        ' forever.
        peer.ReceiveTimeout = 3000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        itcp.Close()
        peer.Close()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' XOR of all bytes; an empty sequence gives 0, and {1,2,3} also gives 0.
    ''' </summary>
    Private Shared Function Xor8(ByVal b As IEnumerable(Of Byte)) As Byte
        Dim x As Byte = 0
        For Each v In b
            x = x Xor v
        Next
        Return x
    End Function

    ' Reads one 7E frame from the terminal's socket, unescapes it and checks the checksum; returns msg id, sim and body.
    Private Function Down() As Tuple(Of Integer, String, Byte())
        Dim raw As New List(Of Byte)
        Dim one(0) As Byte
        ' Reads byte by byte and drops anything before the first 7E. A later 7E ends the frame
        ' only once at least one byte lies between the two flags, because raw must hold more than
        ' two bytes.
        Do
            If peer.Receive(one) = 0 Then Throw New IO.IOException("closed")
            If raw.Count = 0 AndAlso one(0) <> &H7E Then Continue Do
            raw.Add(one(0))
        Loop Until raw.Count > 2 AndAlso one(0) = &H7E
        Dim d As New List(Of Byte)
        ' 7D 02 becomes 7E and 7D followed by any other byte becomes 7D. Raising i inside the For
        ' loop skips the second escape byte.
        For i As Integer = 1 To raw.Count - 2
            If raw(i) = &H7D Then
                d.Add(If(raw(i + 1) = 2, CByte(&H7E), CByte(&H7D)))
                i += 1
            Else
                d.Add(raw(i))
            End If
        Next
        ' The last unescaped byte must equal the XOR of every byte before it.
        Assert.Equal(d(d.Count - 1), Xor8(d.Take(d.Count - 1)))
        Dim b() As Byte = d.ToArray
        ' The body length is the low 10 bits of the attribute word.
        Dim len As Integer = (b(2) * 256 + b(3)) And &H3FF
        ' 12 header bytes plus 1 checksum byte: any frame that carries extra header fields fails
        ' here.
        Assert.Equal(len, b.Length - 13)
        ' Bytes 0-1 give the message id and bytes 4-9 the SIM; bytes 10-11 are not returned, and
        ' the body starts at offset 12.
        Return Tuple.Create(b(0) * 256 + b(1), BitConverter.ToString(b, 4, 6).Replace("-", ""), b.Skip(12).Take(len).ToArray)
    End Function

    ''' <summary>
    ''' Builds head + cmd + 16-bit big-endian data length + one 0 byte + data + XOR of all that. For
    ''' data {0,&amp;HE,&amp;H10} the length bytes are 0,3. bad flips the checksum's low bit so the
    ''' frame fails its check.
    ''' </summary>
    Private Shared Function RecorderFrame(ByVal head As Byte(), ByVal cmd As Byte, ByVal data As Byte(), Optional ByVal bad As Boolean = False) As Byte()
        Dim f As Byte() = CatBytes(head, {cmd, CByte(data.Length >> 8), CByte(data.Length And &HFF), 0}, data)
        Return CatBytes(f, {If(bad, CByte(Xor8(f) Xor 1), Xor8(f))})
    End Function

    <Fact>
    Public Sub RecorderCommands_EachOverloadReachesTheTerminalAsOneFrame()
        ' Sends every recorder command through both overloads, the Sim plus tm form and the
        ' message-content form, and checks the exact bytes that reach peer.
        Dim rm As New ClassTrackRecorderManager
        Dim tm As New ClassTerminalManager
        ' Registers Sim with itcp in tm, which the Sim-based overloads are given.
        tm.UpDateVehicle(Sim, itcp, EnumIsValideGps.有定位, EnumTerminalLoginMode.普通通知, "113.65", "34.76")
        Dim mc As New ClassGBMsgContent With {.SimCard = Sim, .TITCP = itcp}
        Dim crc As New ClassCrcSendByte(20)
        ' Expected vehicle payload: the 17-byte VIN, then the GBK plate and the GBK vehicle type,
        ' each followed by four zero bytes. That makes 12 bytes each for these values.
        Dim vin As Byte() = CatBytes(Gbk.GetBytes("LSVAA4180E2000001"), Gbk.GetBytes("豫A12345"), New Byte(3) {}, Gbk.GetBytes("小型汽车"), New Byte(3) {})
        ' {0,4,&HD2} is 1234 as three big-endian bytes, followed by the 18 GBK bytes of the
        ' licence number.
        Dim driver As Byte() = CatBytes({0, 4, &HD2}, Gbk.GetBytes("410100198001011234"))
        Dim expected As New List(Of Tuple(Of Integer, Byte()))
        For Each viaTid In {True, False}
            ' Set one second early because the BCD clock has whole-second resolution.
            Dim before As Date = Now.AddSeconds(-1)
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc) Else rm.CmdTrackRecordGatherUpdata(mc, crc)
            Dim f = Down()
            Assert.Equal(&H8701, f.Item1)
            Assert.Equal(Sim, f.Item2)
            ' Body prefix: command C2, the AA 75 head, C2 again, length 00 06, reserved 0. Six BCD
            ' time bytes follow at offsets 7-12.
            Assert.Equal(New Byte() {&HC2, &HAA, &H75, &HC2, 0, 6, 0}, f.Item3.Take(7).ToArray)
            ' The BCD bytes print as decimal digits in hex, so "261215083000" parses as
            ' yyMMddHHmmss.
            Dim clock As Date = Date.ParseExact(BitConverter.ToString(f.Item3, 7, 6).Replace("-", ""), "yyMMddHHmmss", Nothing)
            Assert.InRange(clock, before, Now.AddSeconds(1))
            ' Byte 13 is the recorder checksum, the XOR of body bytes 1 through 12.
            Assert.Equal(Xor8(f.Item3.Skip(1).Take(12)), f.Item3(13))

            ' These four commands are sent without reading. The frames wait in the socket and are
            ' read back afterwards in call order. 3600 is 0x000E10, sent as three bytes.
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, 3600) Else rm.CmdTrackRecordGatherUpdata(mc, crc, 3600)
            expected.Add(Tuple.Create(&H8701, CatBytes({&HC3}, RecorderFrame({&HAA, &H75}, &HC3, {0, &HE, &H10}))))
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, "LSVAA4180E2000001", "豫A12345", "小型汽车") Else rm.CmdTrackRecordGatherUpdata(mc, crc, "LSVAA4180E2000001", "豫A12345", "小型汽车")
            expected.Add(Tuple.Create(&H8701, CatBytes({&H82}, RecorderFrame({&HAA, &H75}, &H82, vin))))
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, "1234", "410100198001011234") Else rm.CmdTrackRecordGatherUpdata(mc, crc, "1234", "410100198001011234")
            expected.Add(Tuple.Create(&H8701, CatBytes({&H81}, RecorderFrame({&HAA, &H75}, &H81, driver))))
            ' The control command goes out as message 0x8700 with only the command byte as its
            ' body.
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, CType(5, EnumGBTrackRecordControlCmd)) Else rm.CmdTrackRecordGatherUpdata(mc, crc, CType(5, EnumGBTrackRecordControlCmd))
            expected.Add(Tuple.Create(&H8700, New Byte() {5}))
            For Each e In expected
                f = Down()
                Assert.Equal(e.Item1, f.Item1)
                Assert.Equal(e.Item2, f.Item3)
            Next
            expected.Clear()
        Next
        ' Five commands in each of two passes leave 10 entries in crc.
        Assert.Equal(10, crc.GetCrcListCount)
    End Sub

    <Fact>
    Public Sub RecorderUpload_SplitsFramesAndRecordParsersReadGBT19056Records()
        Dim speeds As Byte() = Enumerable.Range(1, 60).Select(Function(v) CByte(v)).ToArray
        ' 2 head + 1 cmd + 2 length + 1 reserved + 65 data + 1 checksum = 72 bytes; the six-byte
        ' frames below come to 13.
        Dim good1 As Byte() = RecorderFrame({&H55, &H7A}, 5, CatBytes(BcdBytes("2612150800"), speeds))
        Dim bad As Byte() = RecorderFrame({&H55, &H7A}, 2, BcdBytes("261215083000"), True)
        Dim good2 As Byte() = RecorderFrame({&H55, &H7A}, 2, BcdBytes("261215083000"))
        Dim up As New ClassTrackRecorderGatherDataUpload
        ' Upload body: serial 0x0009, command 5, then two stray bytes ahead of the first 55 7A
        ' head. Those stray bytes raise neither event.
        Assert.True(up.FromBytes(CatBytes({0, 9, 5}, {1, 2}, good1, bad, good2)))
        Assert.Equal(Of UShort)(9, up.AckSerialNo)
        Assert.Equal(5, CInt(up.Cmd))
        Dim rm As New ClassTrackRecorderManager
        Dim got As New List(Of String)
        AddHandler rm.recEntirePacket, Sub(o, p, c) got.Add($"ok {CInt(c)} {p.Length}")
        AddHandler rm.recErrorPacket, Sub(o, p, c) got.Add($"bad {CInt(c)} {p.Length}")
        rm.UnEscapeRecorderData(CType(up.DataBlock, Byte()))
        ' The frame with the bad checksum is still reported, but through recErrorPacket, and the
        ' frames keep their order.
        Assert.Equal({"ok 5 72", "bad 2 13", "ok 2 13"}, got.ToArray)
        ' Two bytes are too short for the serial and command header, so FromBytes returns False.
        Assert.False(New ClassTrackRecorderGatherDataUpload().FromBytes({0, 1}))

        ' Each speed block is 5 BCD time bytes plus 60 speeds, 65 bytes. The trailing {1,2} is too
        ' short for a block and yields nothing.
        Dim blocks = rm.CmdGetTrackRecorderSpeedBlock(CatBytes(BcdBytes("2612150800"), speeds, BcdBytes("2612150900"), speeds, {1, 2}))
        Assert.Equal(2, blocks.Count)
        Assert.Equal(New Date(2026, 12, 15, 9, 0, 0), blocks(1).StartTime)
        Assert.Equal(speeds, blocks(1).Speeds.ToArray)
        Dim over = rm.CmdGetTrackRecorderSingleDriverOverTime(CatBytes(Gbk.GetBytes("410100198001011234"), BcdBytes("2612150800"), BcdBytes("2612151215")))
        Assert.Equal("410100198001011234 261215080000 261215121500", String.Join(";", over.Select(Function(o) $"{o.DriverID} {o.StartTime:yyMMddHHmmss} {o.EndTime:yyMMddHHmmss}")))
        ' 0x0004D2 is 1234, read as 123.4 (tenths).
        Dim miles = rm.CmdGetTrackRecorderMileData(CatBytes({0, 4, &HD2}, BcdBytes("2612150800")))
        Assert.Equal(123.4F, miles.Single.Mile)
        Assert.Equal(3600, rm.CmdGetTrackRecorderVehicleSpecification({0, &HE, &H10}))
        Dim issue As New ClassTrackRecorderIssueDataBlock
        ' Six BCD bytes of stop time, then speed/status pairs. Status &H80 reads as 启用 and 0 as
        ' 禁用.
        Assert.True(issue.FromBytes(CatBytes(BcdBytes("261215083059"), {60, &H80, 55, 0})))
        Assert.Equal(New Date(2026, 12, 15, 8, 30, 59), issue.StopTime)
        Assert.Equal("60 启用;55 禁用", String.Join(";", issue.SpeedAndStatus.Select(Function(s) $"{s.Speed} {s.Status.ZhiDongXinHao}")))
    End Sub
    ''' <summary>
    ''' Fills the 28-byte base fields. It returns the same object so callers can chain ToBytes or
    ''' Add.
    ''' </summary>
    Private Shared Function Header(ByVal p As ClassGBExtPositionInfo) As ClassGBExtPositionInfo
        p.AlertFlag.FromInt(3)
        p.Status.FromLong(3, False)
        ' Coordinates are integers; 34760000 and 113650000 match the 34.76 and 113.65 passed to
        ' UpDateVehicle.
        p.Lat = 34760000 : p.Lng = 113650000 : p.Elevation = 88 : p.Speed = 612 : p.Angle = 270 : p.DateBCD = "261215083000"
        Return p
    End Function

    ''' <summary>
    ''' Passes body for several parameters and fails the test unless FromBytes returns True.
    ''' </summary>
    Private Shared Function Parse(ByVal body As Byte()) As ClassGBExtPositionInfo
        Dim q As New ClassGBExtPositionInfo
        Assert.True(q.FromBytes(body, Sim, body, EnumGBMsgDefine.位置信息汇报, body, False))
        Return q
    End Function

    <Fact>
    Public Sub PositionReport_BuiltReportParsesBackFieldForField()
        Dim p As ClassGBExtPositionInfo = Header(New ClassGBExtPositionInfo)
        p.Add(EnumGBExtInfoIDEnum.远程计量仪表里程, 4, 123456)
        p.Add(EnumGBExtInfoIDEnum.远程计量仪表油量, 2, 500)
        p.AddExtPositionMsg(New ClassGBOverSpeedExtInfo With {.AlertPosType = EnumGBOverSpeedExtAlertType.矩形区域, .RegionID = 77})
        p.AddExtPositionMsg(New ClassGBRegionRoadAlertExt With {.AlertPosType = EnumGBOverSpeedExtAlertType.路段, .RegionID = 78, .RegionDirection = EnumInOutZoneDirection.出})
        p.AddExtPositionMsg(New ClassGBRoadDriveTimeExt With {.RegionID = 79, .DriveTime = 600, .Result = EnumGBDriveTimeResult.过长})
        Dim body As Byte() = p.ToBytes
        ' The 28-byte base plus items of id + length + value: mileage 2+4, oil 2+2, overspeed 2+5,
        ' region 2+6, drive time 2+7.
        Assert.Equal(28 + 6 + 4 + 7 + 8 + 9, body.Length)
        ' Offset 38 = 28 + 6 + 4. Item 0x11 with length 5 holds type 2 and region 77 as a DWORD.
        Assert.Equal(New Byte() {&H11, 5, 2, 0, 0, 0, 77}, body.Skip(38).Take(7).ToArray)
        Dim q = Parse(body)
        Assert.Equal("3 3 34760000 113650000 88 612 270 261215083000 123456 500 2,77 4,1,78 600,79,1", $"{q.AlertFlag.ToInt} {q.Status.GetPositionStatus} {q.Lat} {q.Lng} {q.Elevation} {q.Speed} {q.Angle} {q.DateBCD} {q.vMile} {q.VOil} {q.OverSpeedExtendInfo} {q.RegionRoadAlert} {q.RoadDriveTimeAlert}")
    End Sub

    <Fact>
    Public Sub PositionReport_NestedF3AndNumberedItemsAreReadOnce()
        Dim head As Byte() = Header(New ClassGBExtPositionInfo).ToBytes
        Dim DW = Function(v As Integer) New Byte() {CByte((v >> 24) And &HFF), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
        ' Item 0x80 wraps its own sub-items: 0x83 carries mileage 1000, and 0x90 carries alarm
        ' bytes 1 and 2.
        Dim nested As Byte() = CatBytes({&H83, 4}, DWordBytes(1000), {&H90, 2, 1, 2})
        Dim load As Byte() = CatBytes(DWordBytes(1), DWordBytes(321), DWordBytes(15), DWordBytes(0), DWordBytes(9))
        Dim level As Byte() = CatBytes(DWordBytes(2), DWordBytes(1234), DWordBytes(0), DWordBytes(0), DWordBytes(0), DWordBytes(253), DWordBytes(0), DWordBytes(0))
        ' Item F3 holds a count byte (1) and a sub-length before the sensor record. The 0x85 item
        ' gives speed 60.
        Dim q = Parse(CatBytes(head, {&H80, CByte(nested.Length)}, nested, {&HF3, 2, 1, CByte(load.Length)}, load, {7, CByte(level.Length)}, level, {&H85, 2, 0, 60}))
        Assert.Equal("1000 60 123", $"{q.vMile} {q.VSpeed} {q.VOil}")
        Assert.Equal({CType(1, EnumGBAlarm), CType(2, EnumGBAlarm)}, q.extAlertList.ToArray)
        Assert.Equal("1 1 1500 321", String.Join(";", q.weightF3.Select(Function(w) $"{w.sensorId} {CInt(w.loadStatus)} {w.weight} {w.ad}")))

        ' Numbered items 0x11-0x18, B0 and E4. 0x15 with value 5 sets bits 0 and 2, reported as
        ' channels 1 and 3. B0 123456 reads as 12.3456.
        q = Parse(CatBytes(head, {&H11, 5, 1}, DWordBytes(5), {&H12, 6, 2}, DWordBytes(6), {0}, {&H13, 7}, DWordBytes(7), {0, 30, 0},
                      {&H14, 4}, DWordBytes(&H20), {&H15, 4}, DWordBytes(5), {&H16, 4}, DWordBytes(2), {&H17, 2, 0, 1},
                      {&H18, 3, 0, 5, 2}, {&HB0, 4}, DWordBytes(123456), {&HE4, 5, 1, 20, 30, 40, 50}))
        Assert.Equal("1,5 2,0,6 30,7,0", $"{q.OverSpeedExtendInfo} {q.RegionRoadAlert} {q.RoadDriveTimeAlert}")
        Assert.Equal(EnumGBIsBitAlert.是, q.videoAlert.异常驾驶行为报警)
        Assert.Equal("第1 3 通道产生视频信号丢失报警", q.videoLostAlert)
        Assert.Equal("疲劳驾驶 抽烟 12.3456 20", $"{q.abnormalDriveAlert} {q.hoil} {q.AccX}")

        ' 0x92 {4,0,0,0} gives AccX 4, and 0x91 with 200 gives VOil 20.
        q = Parse(CatBytes(head, {&H92, 4, 4, 0, 0, 0}, {&H91, 4, 1, 0, 200, 2}, {&H85, 2, 0, 60}))
        Assert.Equal("4 20 60", $"{q.AccX} {q.VOil} {q.VSpeed}")
    End Sub

    <Fact>
    Public Sub TerminalParameters_EachKindGoesAsIdLenValueAndTheReplyReadsBack()
        Dim tpm As New ClassGBTerminalParameterManager
        tpm.AddParameter(EnumGBTerminalParameterID.心跳发送间隔, 30)
        tpm.AddParameter(EnumGBTerminalParameterID.主服务器地址, "127.0.0.1")
        tpm.AddParameter(EnumGBTerminalParameterID.电子围栏半径, CShort(500))
        tpm.AddParameter(EnumGBTerminalParameterID.车辆颜色, EnumCarColor.黑色)
        tpm.AddParameter(EnumGBTerminalParameterID.位置汇报策略, CType(1, EnumGBPositonUpType))
        tpm.AddParameter(New ClassGBVideoAlert With {.视频信号丢失报警 = EnumGBIsBitAlert.是})
        tpm.AddParameterControlEquipment(EnumGBTerminalParameterID.设置外加热设备参数, True, 10, 40, 5)
        tpm.AddParameterZhenDong(EnumGBTerminalParameterID.设置震动报警阀值, 1.5, -1.5, 2, 0.5, 0.25, -0.5)
        ' The payload is a count byte, then for each item a DWORD id, a length byte and the value:
        ' 30 takes 4 bytes, the short 500 takes 2 (01 F4), and the color takes 1.
        Dim sent As Byte() = CType(tpm.GetTerminalParameterForSend(Sim, Nothing), Byte())
        Dim items As Byte() = CatBytes({0, 0, 0, 1, 4, 0, 0, 0, 30}, {0, 0, 0, &H13, 9}, Gbk.GetBytes("127.0.0.1"), {0, 0, 0, &H31, 2, 1, &HF4}, {0, 0, 0, &H84, 1, 3},
                                  {0, 0, 0, &H20, 4, 0, 0, 0, 1}, {0, 0, 0, &H7A, 4, 0, 0, 0, 1}, {0, 0, &HF0, 0, 4, 1, 10, 40, 5},
                                  {0, 0, &HF0, 1, 12, 0, &H80, 0, &H40, 8, &H80, 1, &H80, 9, &H80, 2, 0})
        Assert.Equal(CatBytes({8}, items), sent)

        Dim crc As New ClassCrcSendByte(10)
        ' Two pending queries with serials 41 and 42. A reply removes only the entry whose serial
        ' it echoes, so after the serial-41 reply one entry is left.
        crc.Add({1}, Nothing, EnumGBMsgDefine.查询终端参数, 41)
        crc.Add({2}, Nothing, EnumGBMsgDefine.查询终端参数, 42)
        Dim got = tpm.QueryTerminalParameterACK(New ClassGBMsgContent With {.Msgbody = CatBytes({0, 41, 8}, items)}, crc)
        Assert.Equal(1, crc.GetCrcListCount)
        Assert.Equal({"心跳发送间隔,30秒", "主服务器地址,127.0.0.1", "电子围栏半径,500m", "车辆颜色,黑色", "位置汇报策略," & [Enum].GetName(GetType(EnumGBPositonUpType), 1),
                      "视频相关报警屏蔽字,1", "设置外加热设备参数,外设开关状态:1 加热时长:10 温度上限:40 温度下限:5", "设置震动报警阀值,警戒值 X轴:128 Y轴:64 Z轴:-128 报警值 X轴:384 Y轴:-384 Z轴:512 "},
                     got.Select(Function(t) t.GetIDStr(t.ParameterID, CType(t.ParameterValue, Byte()), items)).ToArray)
        ' The reply claims two items but carries only the first (9 bytes) and 7 bytes of the
        ' second. Only the complete item comes back, and the serial-42 entry is still removed.
        Dim cut = tpm.QueryTerminalParameterACK(New ClassGBMsgContent With {.Msgbody = CatBytes({0, 42, 2}, items.Take(9 + 7).ToArray)}, crc)
        Assert.Equal({"心跳发送间隔"}, cut.Select(Function(t) t.ParameterID.ToString).ToArray)
        Assert.Equal(0, crc.GetCrcListCount)

        Dim video As New ClassGBTerminalParameterManager
        video.AddParameter(New ClassGBVideoAnalysisAlertSet With {.loadPersonCount = 40, .pilaoGate = 60})
        video.AddParameter(New ClassGBSpecialAlertRecordParameterSet)
        video.AddParameter(New ClassGBVideoParameterSet)
        sent = CType(video.GetTerminalParameterForSend(Sim, Nothing), Byte())
        ' Count 3, then 0x7B {40,60}, then 0x79 {20,5,1} from defaults, then the id and length 21
        ' of 0x75. That is 21 bytes, and the 0x75 value adds 21 more.
        Assert.Equal(New Byte() {3, 0, 0, 0, &H7B, 2, 40, 60, 0, 0, 0, &H79, 3, 20, 5, 1, 0, 0, 0, &H75, 21}, sent.Take(21).ToArray)
        Assert.Equal(21 + 21, sent.Length)
    End Sub
    ''' <summary>
    ''' 28-byte position: 4 alarm bytes 0, status 3, the given latitude, a fixed longitude,
    ''' elevation 9, speed 40, angle 90, then 6 BCD time bytes.
    ''' </summary>
    Private Shared Function Pos28(ByVal lat As Integer, ByVal time As String) As Byte()
        Return CatBytes({0, 0, 0, 0, 0, 0, 0, 3}, {CByte(lat >> 24), CByte((lat >> 16) And &HFF), CByte((lat >> 8) And &HFF), CByte(lat And &HFF)}, {6, &HC6, &H3A, &H50, 0, 9, 0, 40, 0, 90}, BcdBytes(time))
    End Function

    <Fact>
    Public Sub Multimedia_SplitUploadsJoinPerSimAndGapsAreAskedFor()
        Dim mm As New ClassMultiMediaManager
        Dim log As New List(Of String)
        AddHandler mm.recEntirePacket, Sub(o, d) log.Add($"whole {d.MyTerminalid} {d.ID} {d.MultiMediaType} {d.ActionType} {d.ChannelID} {d.GpsData.Lat} {BitConverter.ToString(CType(d.GetMMData, Byte()))}")
        AddHandler mm.recNeedResendPacket, Sub(o, d, a) log.Add($"resend {d.MyTerminalid} {BitConverter.ToString(CType(a, Byte()))}")
        AddHandler mm.recPhotoDataPacket, Sub(o, b, mc, g, d) log.Add($"packet {mc.SimCard} {b.SubPackNo}")
        AddHandler mm.recMsgPacket, Sub(o, d, mc) log.Add($"event {mc.SimCard} {d}")
        ' Each call is one sub-packet of a multimedia upload, with sim, total and number taken
        ' from the message content.
        Dim up = Sub(sim As String, total As Integer, no As Integer, body As Byte())
                     mm.BatchMuitmediaDataUpload(body, New ClassGBMsgContent With {.MsgID = EnumGBMsgDefine.多媒体数据上传, .SimCard = sim, .IsSplit = EnumGBIsPacketSplit.长消息需分包, .SubPacketTotal = total, .SubPacketSerialNo = no}, False)
                 End Sub
        ' The first packet starts with media ID 01020304 (16909060), type 0, format 0, event 1 and
        ' channel 2, then Pos28. Only FF D8 01 02 after that header counts as media data.
        Dim first As Byte() = CatBytes({1, 2, 3, 4, 0, 0, 1, 2}, Pos28(34760000, "261215083000"), {&HFF, &HD8, 1, 2})
        ' Packet 2 arrives before packet 1. It raises no event, and its bytes do not appear in the
        ' joined data.
        up("013900000001", 3, 2, {9, 9})
        up("013900000001", 3, 1, first)
        up("013900000002", 2, 1, CatBytes({0, 0, 0, 7, 0, 0, 0, 1}, Pos28(1, "261215083000"), {&HFF, &HD8}))
        ' Packet 3 before packet 2 raises a resend request: the media ID, count 1 and missing
        ' packet 00 02.
        up("013900000001", 3, 3, {5, &HFF, &HD9})
        ' The repeated packet 3 raises nothing.
        up("013900000001", 3, 3, {5, &HFF, &HD9})
        ' Packet 2 completes the upload. The data joins as FF D8 01 02 + 03 04 + 05 FF D9,
        ' followed by a resend event holding only the media ID.
        up("013900000001", 3, 2, {3, 4})
        up("013900000002", 2, 2, {&HFF, &HD9})
        ' Event upload: ID 8, type 0, format 0, event 4, channel 1, with no sub-packets.
        mm.BatchMuitmediaDataUpload({0, 0, 0, 8, 0, 0, 4, 1}, New ClassGBMsgContent With {.MsgID = EnumGBMsgDefine.多媒体事件信息上传, .SimCard = "013900000003"}, False)
        Assert.Equal({"packet 013900000001 1", "packet 013900000002 1", "packet 013900000001 3", "resend 013900000001 01-02-03-04-01-00-02",
                      "packet 013900000001 2", "whole 013900000001 16909060 图片 定时动作 2 34760000 FF-D8-01-02-03-04-05-FF-D9", "resend 013900000001 01-02-03-04",
                      "packet 013900000002 2", "whole 013900000002 7 图片 平台下发指令 1 1 FF-D8-FF-D9", "resend 013900000002 00-00-00-07",
                      "event 013900000003 多媒体数据ID:8，多媒体类型：图片，多媒体格式编码：JPEG，事件项编码：门开拍照，通道ID:1"}, log.ToArray)

        Dim shot As New ClassMultiMediaTakePhoto With {.ChannelID = 1, .TakeCmd = 3, .TakeInterval = 10, .SaveFlag = EnumSaveFlag.保存, .Resolution = EnumResolution._640x480, .Quality = 5, .Brightness = 128, .Contrast = 64, .Saturateness = 32, .Chroma = 16}
        ' Take command and interval go out as 16-bit big-endian words ({0,3} and {0,10}); the
        ' other fields take one byte each.
        Assert.Equal(New Byte() {1, 0, 3, 0, 10, 1, 2, 5, 128, 64, 32, 16}, CType(shot.ToBytes, Byte()))
        Dim search As New ClassMultiMediaSearchACk
        ' Serial 0x0009, count 2. Each entry is type, channel and event byte followed by a 28-byte
        ' position: {0,1,4} reads as picture, channel 1, door-open event.
        search.CmdBatchMultiMediaSearchACK(CatBytes({0, 9, 0, 2}, {0, 1, 4}, Pos28(11, "261215080000"), {1, 2, 1}, Pos28(22, "261215090000")), Sim, False)
        Assert.Equal(Of UShort)(9, search.AckSerialNo)
        Assert.Equal({"图片 1 门开拍照 11 261215080000", "音频 2 定时动作 22 261215090000"}, search.SearchList.Select(Function(m) $"{m.MultiMediaType} {m.ChannelID} {m.ActionType} {m.Position.Lat} {m.Position.DateBCD}").ToArray)
    End Sub
End Class
