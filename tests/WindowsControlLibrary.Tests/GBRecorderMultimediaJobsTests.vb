Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports WindowsControlLibrary.GBPlatform

Public Class GBRecorderMultimediaJobsTests
    Implements IDisposable

    Private Const Sim As String = "013912345678"
    Private Shared ReadOnly Gbk As Encoding = Encoding.GetEncoding("GBK")
    Private ReadOnly listener As TcpListener
    Private ReadOnly itcp As New TITCP("terminal")
    Private ReadOnly peer As Socket

    Public Sub New()
        listener = New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        itcp.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        peer = listener.AcceptSocket()
        peer.ReceiveTimeout = 3000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        itcp.Close()
        peer.Close()
        listener.Stop()
    End Sub

    Private Shared Function Cat(ParamArray parts()() As Byte) As Byte()
        Dim r As New List(Of Byte)
        For Each p In parts
            r.AddRange(p)
        Next
        Return r.ToArray
    End Function

    Private Shared Function Xor8(ByVal b As IEnumerable(Of Byte)) As Byte
        Dim x As Byte = 0
        For Each v In b
            x = x Xor v
        Next
        Return x
    End Function

    Private Shared Function Bcd(ByVal s As String) As Byte()
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray
    End Function

    ' Reads one 7E frame from the terminal's socket, unescapes it and checks the checksum; returns msg id, sim and body.
    Private Function Down() As Tuple(Of Integer, String, Byte())
        Dim raw As New List(Of Byte)
        Dim one(0) As Byte
        Do
            If peer.Receive(one) = 0 Then Throw New IO.IOException("closed")
            If raw.Count = 0 AndAlso one(0) <> &H7E Then Continue Do
            raw.Add(one(0))
        Loop Until raw.Count > 2 AndAlso one(0) = &H7E
        Dim d As New List(Of Byte)
        For i As Integer = 1 To raw.Count - 2
            If raw(i) = &H7D Then
                d.Add(If(raw(i + 1) = 2, CByte(&H7E), CByte(&H7D)))
                i += 1
            Else
                d.Add(raw(i))
            End If
        Next
        Assert.Equal(d(d.Count - 1), Xor8(d.Take(d.Count - 1)))
        Dim b() As Byte = d.ToArray
        Dim len As Integer = (b(2) * 256 + b(3)) And &H3FF
        Assert.Equal(len, b.Length - 13)
        Return Tuple.Create(b(0) * 256 + b(1), BitConverter.ToString(b, 4, 6).Replace("-", ""), b.Skip(12).Take(len).ToArray)
    End Function

    Private Shared Function RecorderFrame(ByVal head As Byte(), ByVal cmd As Byte, ByVal data As Byte(), Optional ByVal bad As Boolean = False) As Byte()
        Dim f As Byte() = Cat(head, {cmd, CByte(data.Length >> 8), CByte(data.Length And &HFF), 0}, data)
        Return Cat(f, {If(bad, CByte(Xor8(f) Xor 1), Xor8(f))})
    End Function

    <Fact>
    Public Sub RecorderCommands_EachOverloadReachesTheTerminalAsOneFrame()
        Dim rm As New ClassTrackRecorderManager
        Dim tm As New ClassTerminalManager
        tm.UpDateVehicle(Sim, itcp, EnumIsValideGps.有定位, EnumTerminalLoginMode.普通通知, "113.65", "34.76")
        Dim mc As New ClassGBMsgContent With {.SimCard = Sim, .TITCP = itcp}
        Dim crc As New ClassCrcSendByte(20)
        Dim vin As Byte() = Cat(Gbk.GetBytes("LSVAA4180E2000001"), Gbk.GetBytes("豫A12345"), New Byte(3) {}, Gbk.GetBytes("小型汽车"), New Byte(3) {})
        Dim driver As Byte() = Cat({0, 4, &HD2}, Gbk.GetBytes("410100198001011234"))
        Dim expected As New List(Of Tuple(Of Integer, Byte()))
        For Each viaTid In {True, False}
            Dim before As Date = Now.AddSeconds(-1)
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc) Else rm.CmdTrackRecordGatherUpdata(mc, crc)
            Dim f = Down()
            Assert.Equal(&H8701, f.Item1)
            Assert.Equal(Sim, f.Item2)
            Assert.Equal(New Byte() {&HC2, &HAA, &H75, &HC2, 0, 6, 0}, f.Item3.Take(7).ToArray)
            Dim clock As Date = Date.ParseExact(BitConverter.ToString(f.Item3, 7, 6).Replace("-", ""), "yyMMddHHmmss", Nothing)
            Assert.InRange(clock, before, Now.AddSeconds(1))
            Assert.Equal(Xor8(f.Item3.Skip(1).Take(12)), f.Item3(13))

            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, 3600) Else rm.CmdTrackRecordGatherUpdata(mc, crc, 3600)
            expected.Add(Tuple.Create(&H8701, Cat({&HC3}, RecorderFrame({&HAA, &H75}, &HC3, {0, &HE, &H10}))))
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, "LSVAA4180E2000001", "豫A12345", "小型汽车") Else rm.CmdTrackRecordGatherUpdata(mc, crc, "LSVAA4180E2000001", "豫A12345", "小型汽车")
            expected.Add(Tuple.Create(&H8701, Cat({&H82}, RecorderFrame({&HAA, &H75}, &H82, vin))))
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, "1234", "410100198001011234") Else rm.CmdTrackRecordGatherUpdata(mc, crc, "1234", "410100198001011234")
            expected.Add(Tuple.Create(&H8701, Cat({&H81}, RecorderFrame({&HAA, &H75}, &H81, driver))))
            If viaTid Then rm.CmdTrackRecordGatherUpdata(Sim, tm, crc, CType(5, EnumGBTrackRecordControlCmd)) Else rm.CmdTrackRecordGatherUpdata(mc, crc, CType(5, EnumGBTrackRecordControlCmd))
            expected.Add(Tuple.Create(&H8700, New Byte() {5}))
            For Each e In expected
                f = Down()
                Assert.Equal(e.Item1, f.Item1)
                Assert.Equal(e.Item2, f.Item3)
            Next
            expected.Clear()
        Next
        Assert.Equal(10, crc.GetCrcListCount)
    End Sub

    <Fact>
    Public Sub RecorderUpload_SplitsFramesAndRecordParsersReadGBT19056Records()
        Dim speeds As Byte() = Enumerable.Range(1, 60).Select(Function(v) CByte(v)).ToArray
        Dim good1 As Byte() = RecorderFrame({&H55, &H7A}, 5, Cat(Bcd("2612150800"), speeds))
        Dim bad As Byte() = RecorderFrame({&H55, &H7A}, 2, Bcd("261215083000"), True)
        Dim good2 As Byte() = RecorderFrame({&H55, &H7A}, 2, Bcd("261215083000"))
        Dim up As New ClassTrackRecorderGatherDataUpload
        Assert.True(up.FromBytes(Cat({0, 9, 5}, {1, 2}, good1, bad, good2)))
        Assert.Equal(Of UShort)(9, up.AckSerialNo)
        Assert.Equal(5, CInt(up.Cmd))
        Dim rm As New ClassTrackRecorderManager
        Dim got As New List(Of String)
        AddHandler rm.recEntirePacket, Sub(o, p, c) got.Add($"ok {CInt(c)} {p.Length}")
        AddHandler rm.recErrorPacket, Sub(o, p, c) got.Add($"bad {CInt(c)} {p.Length}")
        rm.UnEscapeRecorderData(CType(up.DataBlock, Byte()))
        Assert.Equal({"ok 5 72", "bad 2 13", "ok 2 13"}, got.ToArray)
        Assert.False(New ClassTrackRecorderGatherDataUpload().FromBytes({0, 1}))

        Dim blocks = rm.CmdGetTrackRecorderSpeedBlock(Cat(Bcd("2612150800"), speeds, Bcd("2612150900"), speeds, {1, 2}))
        Assert.Equal(2, blocks.Count)
        Assert.Equal(New Date(2026, 12, 15, 9, 0, 0), blocks(1).StartTime)
        Assert.Equal(speeds, blocks(1).Speeds.ToArray)
        Dim over = rm.CmdGetTrackRecorderSingleDriverOverTime(Cat(Gbk.GetBytes("410100198001011234"), Bcd("2612150800"), Bcd("2612151215")))
        Assert.Equal("410100198001011234 261215080000 261215121500", String.Join(";", over.Select(Function(o) $"{o.DriverID} {o.StartTime:yyMMddHHmmss} {o.EndTime:yyMMddHHmmss}")))
        Dim miles = rm.CmdGetTrackRecorderMileData(Cat({0, 4, &HD2}, Bcd("2612150800")))
        Assert.Equal(123.4F, miles.Single.Mile)
        Assert.Equal(3600, rm.CmdGetTrackRecorderVehicleSpecification({0, &HE, &H10}))
        Dim issue As New ClassTrackRecorderIssueDataBlock
        Assert.True(issue.FromBytes(Cat(Bcd("261215083059"), {60, &H80, 55, 0})))
        Assert.Equal(New Date(2026, 12, 15, 8, 30, 59), issue.StopTime)
        Assert.Equal("60 启用;55 禁用", String.Join(";", issue.SpeedAndStatus.Select(Function(s) $"{s.Speed} {s.Status.ZhiDongXinHao}")))
    End Sub
End Class
