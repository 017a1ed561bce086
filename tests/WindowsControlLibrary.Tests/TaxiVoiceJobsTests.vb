Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports WindowsControlLibrary.Voice

Public Class TaxiVoiceFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/taxivoice.sql")
    Public ReadOnly AMap As New StandInProcess("stubs/AMapStub/bin/Debug/net48/AMapStub.exe", "")
    Public ReadOnly SmsFile As String = Path.GetTempFileName
    Public ReadOnly Sms As StandInProcess

    Public Sub New()
        Sms = New StandInProcess("stubs/SmsStub/bin/Debug/net48/SmsStub.exe", """" & SmsFile & """")
    End Sub

    Public Function Open() As SqlConnection
        Dim c As New SqlConnection(Sql.ConnectionString)
        c.Open()
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
        AMap.Dispose()
        Sms.Dispose()
        File.Delete(SmsFile)
    End Sub
End Class

Public Class TaxiVoiceJobsTests
    Implements IClassFixture(Of TaxiVoiceFixture)
    Implements IDisposable
    Private Const Company As String = "0000000001"
    Private Const SmsModel As String = "司机{1}在{2}接您,车牌{3},{4}{5}"
    Private ReadOnly db As TaxiVoiceFixture
    Private ReadOnly host As TaxiVoiceHost
    Private ReadOnly terminals As New List(Of VoiceTerminal)

    Public Sub New(ByVal fixture As TaxiVoiceFixture)
        db = fixture
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & fixture.AMap.Port)
        SetLibrarySetting("lcqxtSmsUrl", "http://127.0.0.1:" & fixture.Sms.Port & "/sms.aspx")
        SetLibrarySetting("obsetSmsUrl", "http://127.0.0.1:" & fixture.Sms.Port & "/obset")
        Dim m As New ClassTaxiVoiceManager(False, SmsModel)
        m.INitZipCode(fixture.Sql.ConnectionString)
        host = New TaxiVoiceHost(m, fixture.Sql.ConnectionString)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each t In terminals
            t.Dispose()
        Next
        host.Dispose()
    End Sub

    Private Function Login(ByVal tid As String, ByVal channel As Byte, Optional ByVal userID As String = Company) As VoiceTerminal
        Dim t As New VoiceTerminal(host.Port, tid, userID, channel)
        terminals.Add(t)
        Assert.Equal(EnumVoiceCmdResult.成功, t.Ask(EnumVoiceCmd.登陆确认, {}, EnumVoiceCmd.登陆确认))
        Return t
    End Function

    Private Shared Function Tid(ByVal n As Integer) As String
        Return "00000000" & "0139" & n.ToString("00000000")
    End Function

    Private Shared Function Heartbeat(ByVal lng As Double, ByVal lat As Double, ParamArray tail As Byte()) As Byte()
        Dim d As New List(Of Byte)
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertInt32ToArray(CLng(lng * 100000)))
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertInt32ToArray(CLng(lat * 100000)))
        d.AddRange({EnumIsValideGps.高精度, EnumIsPowerOn.点火, EnumLoadOnState.满载, 0, 0})
        d.AddRange(tail)
        Return d.ToArray
    End Function

    <Fact>
    Public Sub INitZipCode_FillsTheManagersAndFindsTheCompaniesServingAnAddress()
        Dim m As New ClassTaxiVoiceManager(False, SmsModel)
        Dim got As ClassTaxiCompanyInfoManager = Nothing
        AddHandler m.DBInitOk, Sub(o, z, tci) got = tci
        m.INitZipCode(db.Sql.ConnectionString)
        Assert.Equal(3, got.GetCompanyInfoList.Count)
        Assert.Equal("雁塔区", m.GetZipCodeManager.GetServerZipCode("陕西省西安市雁塔区小寨东路").regionName)
        Assert.Equal({"0000000001"}, m.GetCompanyListByDepaddr("陕西省西安市雁塔区小寨东路", "碑林区钟楼", "13800000000", 0, 0).Select(Function(c) c.companyID))
        Assert.Equal({"0000000003"}, m.GetCompanyListByDepaddr("北京市东城区王府井", "", "13800000000", 0, 0).Select(Function(c) c.companyID))
        Assert.Empty(m.GetCompanyListByDepaddr("上海市黄浦区南京路", "", "13800000000", 0, 0))
    End Sub

    <Fact>
    Public Sub Blacklist_RowsInAndOutOfTheTableDriveIsBlackPhone()
        Dim bm As New ClassTaxiCallPhoneBlackManager
        Assert.Equal(1, bm.Insert(db.Sql.ConnectionString, New ClassTaxiCallPhoneBlack With {.tel = " 13700000001 ", .oprUser = 5, .reason = "骚扰"}))
        Assert.Equal(1, bm.Insert(db.Sql.ConnectionString, New ClassTaxiCallPhoneBlack With {.tel = "13700000002", .oprUser = 6, .reason = "恶意"}))
        Dim m = host.Manager
        m.SetBlackPhoneList(bm.GetList(db.Sql.ConnectionString))
        Assert.True(m.IsBlackPhone("13700000001"))
        Assert.False(m.IsBlackPhone("13700000003"))
        Dim row = bm.GetClassByPhoneNum(db.Sql.ConnectionString, "13700000001")
        Assert.Equal("骚扰", row.reason)
        Assert.Equal({"13700000002"}, bm.GetListByCsn(db.Sql.ConnectionString, 6).Select(Function(b) b.tel))
        Assert.Equal(1, bm.Delete(db.Sql.ConnectionString, row))
        m.SetBlackPhoneList(bm.GetList(db.Sql.ConnectionString))
        Assert.False(m.IsBlackPhone("13700000001"))
        Assert.True(m.IsBlackPhone("13700000002"))
        Assert.Equal(1, bm.DeleteByFlag(db.Sql.ConnectionString, bm.GetClassByPhoneNum(db.Sql.ConnectionString, "13700000002").id))
    End Sub

    <Fact>
    Public Sub Talk_LoginHeartbeatFloorRelayListenAndForcedInterruption()
        Dim overs As New BlockingCollection(Of Object())
        AddHandler host.Manager.SpeakOverEvent, Sub(o, t, ch, st, et, data, uid) overs.Add({t, ch, data, uid})
        Dim console = Login(Tid(90), 0)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.心跳包, Heartbeat(108.94, 34.22), EnumVoiceCmd.心跳包确认))
        Dim pos = host.Manager.GetPositionList.Single
        Assert.Equal({Tid(1), "108.94", "34.22"}, {pos.MyTerminalID, pos.MyRecLongtitude.ToString, pos.MyRecLatitude.ToString})

        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.申请通话, {9}, EnumVoiceCmd.申请通话确认))
        Assert.Equal({9}, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.TITCP_DATA)))
        Assert.Equal(EnumVoiceCmdResult.失败_通道被占用, d2.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_您没有监听权限, d2.Ask(EnumVoiceCmd.监听, {1}, EnumVoiceCmd.监听确认))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.监听, {1}, EnumVoiceCmd.监听确认))
        Dim voice As Byte() = {2, 0, 0, 0, 0, 11, 12, 13}
        d1.Send(EnumVoiceCmd.通话, voice)
        Assert.Equal(voice, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Equal(voice, VoiceTerminal.Body(console.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Null(d1.WaitFor(EnumVoiceCmd.通话确认, 300))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.结束监听, {}, EnumVoiceCmd.结束监听确认))
        Assert.Equal(EnumVoiceCmdResult.失败_别人在占用通道您无法结束, d2.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Dim over As Object() = Nothing
        Assert.True(overs.TryTake(over, 3000))
        Assert.Equal({Tid(1), 1, Company}, {over(0), CInt(over(1)), over(3)})
        Assert.Equal({11, 12, 13}, CType(over(2), Byte()).Select(Function(b) CInt(b)))

        ' 强插: the console cuts the speaker off and talks; drivers can't force in.
        Assert.Equal(EnumVoiceCmdResult.成功, d2.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_您没有强插权限, d1.Ask(EnumVoiceCmd.强插通话, {1}, EnumVoiceCmd.强插通话确认))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.强插通话, {1}, EnumVoiceCmd.强插通话确认))
        Assert.NotNull(d2.WaitFor(EnumVoiceCmd.强制断开))
        console.Send(EnumVoiceCmd.通话, voice)
        Assert.Equal(voice, VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Equal(voice, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Equal(EnumVoiceCmdResult.失败_当前有人在强插, d1.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.结束强插, {}, EnumVoiceCmd.结束强插确认))
        Assert.True(overs.TryTake(over, 3000))
        Assert.Equal(Tid(90), over(0))

        ' A talk left without 结束通话 ends after more than 3 s without voice.
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.False(overs.TryTake(over, 2500))
        Assert.True(overs.TryTake(over, 4000))
        Assert.Equal(Tid(1), over(0))
    End Sub

    <Fact>
    Public Sub Requests_FromAnUnknownUserOrTheWrongChannelAreRefused()
        Dim stranger As New VoiceTerminal(host.Port, Tid(5), "0000000009", 1)
        terminals.Add(stranger)
        Assert.Equal(EnumVoiceCmdResult.失败_用户不存在, stranger.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_用户不存在, stranger.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Dim d1 = Login(Tid(1), 1)
        Dim apply As Byte() = {EnumAccessDeviceType.转接器自动发送_语音, 0, 0, 0, 3, AscW("1"), AscW("2"), AscW("3")}
        Assert.Equal(EnumVoiceCmdResult.失败_通道不存在, d1.Ask(EnumVoiceCmd.获取位置信息, apply, EnumVoiceCmd.申请上传叫车语音确认))
        Assert.Equal(EnumVoiceCmdResult.失败_通道不存在, d1.Ask(EnumVoiceCmd.结束上传叫车语音, apply, EnumVoiceCmd.结束上传叫车语音确认))
    End Sub

    <Fact>
    Public Sub BatchRec_JoinsAFrameSplitOverTwoReadsAndTakesTwoFramesInOneRead()
        Dim d1 = Login(Tid(1), 1)
        Dim hb As Byte() = VoiceTerminal.Frame(EnumVoiceCmd.心跳包, Tid(1), Company, 1, Heartbeat(108.9, 34.2))
        d1.SendRaw(hb.Take(10).ToArray)
        Threading.Thread.Sleep(300)
        d1.SendRaw(hb.Skip(10).ToArray)
        Dim ack = d1.WaitFor(EnumVoiceCmd.心跳包确认)
        Assert.NotNull(ack)
        Assert.Equal(EnumVoiceCmdResult.成功, CType(ack(2), EnumVoiceCmdResult))
        d1.SendRaw(hb.Concat(VoiceTerminal.Frame(EnumVoiceCmd.申请通话, Tid(1), Company, 1, {})).ToArray)
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.心跳包确认))
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.申请通话确认))
    End Sub
End Class
