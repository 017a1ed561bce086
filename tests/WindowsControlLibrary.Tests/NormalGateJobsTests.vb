Imports System.Text

''' <summary>
''' xUnit builds a new instance for every test, so each test gets its own gate, terminal manager,
''' event list and ack list.
''' </summary>
Public Class NormalGateJobsTests
    Private Const Tid As String = "T0000001"
    Private ReadOnly gate As New ClassNormalGate
    Private ReadOnly tm As New ClassTerminalLoginInfoManager
    Private ReadOnly events As New List(Of Object())
    Private ReadOnly acks As New List(Of String)

    Public Sub New()
        ' Registers Tid as a logged-in terminal, so commands naming it resolve to this exact
        ' record.
        tm.UpDateVehicle(Tid, "127.0.0.1", 9000, Nothing, EnumIsValideGps.高精度, EnumTerminalLoginMode.普通通知, "120.1", "30.2")
        ' Flattens every ack to "terminal|protocol|serial|seq". The seq field carries the received
        ' command with its commas turned into "//".
        AddHandler gate.RecCommCmdAck, Sub(o, sm) acks.Add(String.Format("{0}|{1}|{2}|{3}", sm.MyTerminalID, sm.MyProtocolNo, sm.MyRecBytesTotal, sm.MySendInfoSeq))
    End Sub

    ''' <summary>
    ''' tidLen 8 matches Tid's length. When limit is True, a terminal ID of any other length drops
    ''' the command.
    ''' </summary>
    Private Sub Send(ByVal text As String, Optional ByVal tidLen As Integer = 8, Optional ByVal limit As Boolean = True)
        gate.BatchCommStr(text, tidLen, False, tm, limit)
    End Sub

    Private Shared Function Gbk(ByVal s As String) As Byte()
        Return Encoding.GetEncoding("GBK").GetBytes(s)
    End Function

    ''' <summary>
    ''' Returns the GBK bytes of s as unseparated hex. For example, "01 02" becomes "3031203032".
    ''' The gate turns this hex back into text before parsing it by format.
    ''' </summary>
    Private Shared Function Hex(ByVal s As String) As String
        Return BitConverter.ToString(Gbk(s)).Replace("-", "")
    End Function

    <Fact>
    Public Sub Interval_RaisesTypedEventWithTheTerminalRecordThenAck()
        AddHandler gate.RecCommCmdInterval, Sub(o, ti, a, b, c, batch, dnl, em, tmp) events.Add({o, ti, a, b, c, batch, dnl, em, tmp})
        Send("cmdInterval,7,T0000001,30,300,60,0,2;")
        Dim e = events.Single
        Assert.Equal({"cmdInterval", "7", Tid, "30", "300", "60", "0", "2"}, CType(e(0), String()))
        Assert.Same(tm.IsContainsTerminal(Tid), e(1))
        ' The numbers 30, 300, 60 and 2 come from the text, skipping its "0" field. The values
        ' 120, 120 and False do not appear in the text, so the gate supplies them itself.
        Assert.Equal(New Object() {30, 300, 60, 2, 120, 120, False}, e.Skip(2).ToArray)
        Assert.Equal({"T0000001|AckIntervalOk|7|cmdInterval//7//T0000001//30//300//60//0//2"}, acks)
    End Sub

    <Fact>
    Public Sub Dropped_ShortTextBadSerialWrongTidLengthOrUnknownName()
        AddHandler gate.RecCommCmdReset, Sub(o, ti) events.Add({ti.terminalID})
        Send("cmdReset,")
        Send("cmdReset,x,T0000001")
        Send("cmdReset,1,T001")
        Send("cmdNoSuch,1,T0000001")
        Assert.Empty(events)
        Assert.Empty(acks)
        ' With the limit off, the 4-character ID is accepted and acked.
        Send("cmdReset,1,T001", 8, False)
        Assert.Equal("T001", events.Single()(0))
        Assert.Equal({"T001|AckResetOk|1|cmdReset//1//T001"}, acks)
    End Sub

    <Fact>
    Public Sub NamesAnyCase_UnknownTerminalPlaceholder_NoAckOrNothingForSome()
        Dim tis As New List(Of ClassTerminalLoginInfo)
        AddHandler gate.RecCommCmdReset, Sub(o, ti) tis.Add(ti)
        Send("CMDRESET,1,T0000001")
        Send("cmdreset,2,T0000009")
        Assert.True(tis(0).isOnline)
        Assert.Equal({"T0000009", "False"}, {tis(1).terminalID, tis(1).isOnline.ToString})
        Assert.Null(tis(1).ITcp)
        Assert.Equal(2, acks.Count)

        AddHandler gate.RecCommCmdPosForMobile, Sub(o, ti, addr, phone) events.Add({addr, phone})
        ' This command raises its event but sends no ack, so the ack count stays at 2.
        Send("cmdGetPosForMobile,3,T0000001,文三路,13800000000")
        Assert.Equal(New Object() {"文三路", "13800000000"}, events.Single)
        Assert.Equal(2, acks.Count)

        AddHandler gate.RecCommCmdModifyIp, Sub(o, ti, ip, port) events.Add({ip, port})
        AddHandler gate.RecCommCmdModifyId, Sub(o, ti, id) events.Add({id})
        ' An empty IP or an empty new ID raises no event and no ack. The single event is the
        ' earlier position request.
        Send("cmdCorrectIP,4,T0000001,,x,9000")
        Send("cmdModiId,5,T0000001,")
        Assert.Equal(1, events.Count)
        Assert.Equal(2, acks.Count)
        ' The IP is trimmed and the port comes from the field after "x". The Substring(0, 24)
        ' length covers exactly "T0000001|AckModifyIPOk|6".
        Send("cmdCorrectIP,6,T0000001, 10.0.0.8 ,x,9000")
        Assert.Equal(New Object() {"10.0.0.8", 9000}, events.Last)
        Assert.Equal("T0000001|AckModifyIPOk|6", acks.Last.Substring(0, 24))
    End Sub

    <Fact>
    Public Sub SendMsg_UnescapesSemicolonsAndCommas()
        AddHandler gate.RecCommCmdSendMsg, Sub(o, ti, msg, isPhone) events.Add({msg, isPhone})
        Send("cmdSendMsg,8,T0000001,a//b\\c,True")
        Send("cmdSendMsg,9,T0000001,hello")
        Assert.Equal(New Object() {"a;b,c", True}, events(0))
        Assert.Equal(New Object() {"hello", False}, events(1))
        Assert.Equal("T0000001|AckSendMsgOk|8|cmdSendMsg//8//T0000001//a//b\\c//True", acks(0))
    End Sub

    <Fact>
    Public Sub CorrectTime_ThreeModesAndItsOwnAck()
        AddHandler gate.RecCommCmdQueryTime, Sub(o, ti) events.Add({"query"})
        AddHandler gate.RecCommCmdCorrectTime, Sub(o, ti) events.Add({"correct"})
        AddHandler gate.RecCommCmdSetWorkDayFor3Y, Sub(o, ti, mode, subMode, workDay, data) events.Add({mode, CInt(subMode), workDay, data})
        AddHandler gate.RecCommCmdSetWorkModeFor3Y, Sub(o, ti, mode, data) events.Add({mode, data})
        AddHandler gate.RecCommCmdLedOpenClose, Sub(o, ti, oc) events.Add({oc})
        Send("cmdCorrectTime,1,T0000001,0,0")
        Send("cmdCorrectTime,2,T0000001,0,1")
        Send("cmdCorrectTime,3,T0000001,1,2,5,0A0B")
        Send("cmdCorrectTime,4,T0000001,2,a,b")
        Send("cmdLedOpenClose,5,T0000001,0")
        Send("cmdLedOpenClose,6,T0000001,1")
        Assert.Equal("query", events(0)(0))
        Assert.Equal("correct", events(1)(0))
        Assert.Equal(New Object() {EnumCmdCorrectTimeMode.设置个性化时间, 2, 5, New Byte() {10, 11}}, events(2))
        Assert.Equal(New Object() {EnumCmdCorrectTimeMode.设置工作模式, "2,a,b"}, events(3))
        Assert.Equal(New Object() {EnumSetModePara.设置或打开}, events(4))
        Assert.Equal(New Object() {EnumSetModePara.取消或清零或关闭}, events(5))
        ' Takes the protocol-code part of each flattened ack.
        Dim codes = acks.Select(Function(a) a.Split("|"c)(1)).ToArray
        Assert.Equal(CType(EnumCommCmd.cmdCorrectTime, AckInfo).ToString, codes(0))
        Assert.Single(codes.Take(4).Distinct)
        Assert.Equal({"AckLedOpenCloseOk", "AckLedOpenCloseOk"}, codes.Skip(4))
        Assert.DoesNotContain(codes(0), codes.Skip(4))
    End Sub

    <Fact>
    Public Sub TransData_FourFormatsFromGbkHex()
        AddHandler gate.RecTransData, Sub(o, t, bytes, mode, type) events.Add({t, bytes, CInt(type)})
        Send("cmdTransData,1,T0000001," & Hex("01 02") & ",0,0,65")
        Send("cmdTransData,2,T0000001," & Hex("0000000111111111") & ",0,1,0")
        Send("cmdTransData,3,T0000001," & Hex("0A0B") & ",0,2,0")
        Send("cmdTransData,4,T0000001," & Hex("中文") & ",0,3,0")
        Send("cmdTransData,5,T0000001," & Hex("01，02") & ",0,0,0")
        Assert.Equal(New Object() {Tid, New Byte() {1, 2}, 65}, events(0))
        Assert.Equal(New Byte() {1, 255}, events(1)(1))
        Assert.Equal(New Byte() {10, 11}, events(2)(1))
        Assert.Equal(Gbk("中文"), events(3)(1))
        Assert.Equal(New Byte() {1, 2}, events(4)(1))
    End Sub

    <Fact>
    Public Sub FeeSet_UrlEncodedJsonWithTheGatewayAsSender()
        AddHandler gate.RecCmdTaxiFeeSet, Sub(o, ti, f) events.Add({o, ti, f})
        Dim json = "{""dayStartPrice"":10,""dayPrice"":2.5,""dayGBPrice"":0.5,""nightStartPrice"":12,""nightPrice"":3,""nightStartTime"":""23:00"",""nightEndTime"":""05:00"",""startDistance"":3,""distance"":1}"
        Send("cmdcmdTaxiFeeSet,6,T0000001," & Uri.EscapeDataString(json))
        Dim e = events.Single
        Assert.Same(gate, e(0))
        Dim fs As ClassTaxiFeeSet = e(2)
        Assert.Equal({10D, 2.5D, 0.5D, 12D, 3D, 3D, 1D}, {fs.dayStartPrice, fs.dayPrice, fs.dayGBPrice, fs.nightStartPrice, fs.nightPrice, fs.startDistance, fs.distance})
        Assert.Equal({"23:00", "05:00"}, {fs.nightStartTime, fs.nightEndTime})
        Assert.Equal("T0000001|cmdTaxiFeeSet|6", acks.Single.Substring(0, 24))
    End Sub

    <Fact>
    Public Sub VoiceAdvAndNaviRoute_DecodeTheirFields()
        AddHandler gate.RecVoiceAdv, Sub(o, ti, t, content, prop) events.Add({CInt(t), content, prop})
        AddHandler gate.RecNaviRoute, Sub(o, ti, json, m) events.Add({m})
        Send("cmdVoiceAdv,1,T0000001,2," & Convert.ToBase64String(Gbk("欢迎乘车")) & "," & Convert.ToBase64String(Gbk("loop=1")))
        Send("cmdNaviRoute,2,T0000001," & Uri.EscapeDataString("[[120.1,30.2],[120.3,30.4]]") & ",route1")
        Assert.Equal(New Object() {2, "欢迎乘车", "loop=1"}, events(0))
        Dim mml As Mapx.MMLine = events(1)(0)
        Assert.Equal("route1", mml.infoName)
        Assert.Equal({120.1, 30.2, 120.3, 30.4}, mml.Points.SelectMany(Function(p) {p.X, p.Y}))
        Assert.Equal("NaviRoute", acks(1).Split("|"c)(1))
    End Sub

    <Fact>
    Public Sub Vehicle_RaisedOnlyWhenItParses()
        AddHandler gate.RecCommCmdVehicle, Sub(o, opr, v, csn) events.Add({v.TId, v.VehicleNO, csn})
        Dim fields = Enumerable.Range(0, 20).Select(Function(i) "f" & i).ToArray
        Send("cmdVehicle,4,T0000001,0," & String.Join(",", fields))
        Assert.Empty(events)
        Send("cmdVehicle,5,T0000001,0," & New ClassVehicleInfo With {.TId = "T0000002", .VehicleNO = "豫A001"}.ToString)
        Assert.Equal(New Object() {"T0000002", "豫A001", 5}, events.Single)
    End Sub

    <Fact>
    Public Sub TaxiMessages_FirstUnderANumberWinsUntilRemoved()
        Dim got As New List(Of Object())
        AddHandler gate.RecTaxiMsg, Sub(o, csn, msg) got.Add({csn, msg})
        Send("cmdtmsg,5,T0000001,M1")
        Send("cmdtmsg,6,T0000001,M1")
        Send("cmdtmsg,7,T0000001,")
        Assert.Equal({5, 6}, got.Select(Function(g) CInt(g(0))))
        Assert.Same(got(0)(1), gate.GetTaxiMsg("M1"))
        Assert.Equal({"cmdtmsg", "cmdtmsg", "None"}, acks.Select(Function(a) a.Split("|"c)(1)))
        gate.RemoveTaxiMsg(Tid, "M1")
        Assert.Null(gate.GetTaxiMsg("M1"))
    End Sub
End Class
