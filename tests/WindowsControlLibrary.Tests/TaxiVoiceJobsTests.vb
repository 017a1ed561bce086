Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports WindowsControlLibrary.Voice

''' <summary>
''' Starts SQL Server loaded from taxivoice.sql, plus a map process and an SMS process on local
''' ports. All of them are shared by every test of TaxiVoiceJobsTests.
''' </summary>
Public Class TaxiVoiceFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/taxivoice.sql")
    Public ReadOnly AMap As New StandInProcess("stubs/AMapStub/bin/Debug/net48/AMapStub.exe", "")
    ''' <summary>
    ''' The SMS process is given this temp file's path. It writes each message it receives into the
    ''' file as a line of JSON, which the grab test reads back.
    ''' </summary>
    Public ReadOnly SmsFile As String = Path.GetTempFileName
    Public ReadOnly Sms As StandInProcess

    Public Sub New()
        ' SmsFile's initializer has already run before the constructor body, so its path is ready
        ' to quote into the argument string.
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
        ' Deleted after Sms.Dispose, once the process is no longer writing to the file.
        File.Delete(SmsFile)
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for every test, so each test gets a fresh manager and host, while
''' the database, map and SMS processes are shared. Dispose closes this test's terminals and its
''' host.
''' </summary>
Public Class TaxiVoiceJobsTests
    Implements IClassFixture(Of TaxiVoiceFixture)
    Implements IDisposable
    Private Const Company As String = "0000000001"
    ''' <summary>
    ''' Template for the passenger's SMS. The grab test shows {1} filled with the driver's phone,
    ''' {2} with the pickup address, {3} with the plate, and {4} and {5} with the trailing name and
    ''' number.
    ''' </summary>
    Private Const SmsModel As String = "司机{1}在{2}接您,车牌{3},{4}{5}"
    Private ReadOnly db As TaxiVoiceFixture
    Private ReadOnly host As TaxiVoiceHost
    Private ReadOnly terminals As New List(Of VoiceTerminal)

    Public Sub New(ByVal fixture As TaxiVoiceFixture)
        db = fixture
        ' Points the library's map and SMS URLs at the shared processes before the manager is
        ' built. Every constructor sets gaoDeUrl again, so a test that changes it affects no later
        ' test.
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & fixture.AMap.Port)
        SetLibrarySetting("lcqxtSmsUrl", "http://127.0.0.1:" & fixture.Sms.Port & "/sms.aspx")
        SetLibrarySetting("obsetSmsUrl", "http://127.0.0.1:" & fixture.Sms.Port & "/obset")
        Dim m As New ClassTaxiVoiceManager(False, SmsModel)
        ' Loads zip codes and company data from the database before the host starts accepting
        ' connections.
        m.INitZipCode(fixture.Sql.ConnectionString)
        host = New TaxiVoiceHost(m, fixture.Sql.ConnectionString)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each t In terminals
            t.Dispose()
        Next
        host.Dispose()
    End Sub

    ''' <summary>
    ''' Every terminal must log in with an empty 登陆确认 and get 成功 back before its other commands. The
    ''' default user id is Company.
    ''' </summary>
    Private Function Login(ByVal tid As String, ByVal channel As Byte, Optional ByVal userID As String = Company) As VoiceTerminal
        Dim t As New VoiceTerminal(host.Port, tid, userID, channel)
        terminals.Add(t)
        Assert.Equal(EnumVoiceCmdResult.成功, t.Ask(EnumVoiceCmd.登陆确认, {}, EnumVoiceCmd.登陆确认))
        Return t
    End Function

    ''' <summary>
    ''' Builds a 20-digit terminal id; for example, Tid(1) is 00000000013900000001. The driver tests
    ''' expect the last eleven digits to be the driver's phone.
    ''' </summary>
    Private Shared Function Tid(ByVal n As Integer) As String
        Return "00000000" & "0139" & n.ToString("00000000")
    End Function

    ''' <summary>
    ''' Coordinates are sent as 4-byte integers of degrees times 100000; for example, 108.94 becomes
    ''' 10894000. Three status bytes and two zero bytes follow, then the optional tail.
    ''' </summary>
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
        ' DBInitOk hands over the company manager that INitZipCode filled. The script holds three
        ' companies.
        AddHandler m.DBInitOk, Sub(o, z, tci) got = tci
        m.INitZipCode(db.Sql.ConnectionString)
        Assert.Equal(3, got.GetCompanyInfoList.Count)
        Assert.Equal("雁塔区", m.GetZipCodeManager.GetServerZipCode("陕西省西安市雁塔区小寨东路").regionName)
        ' The departure address decides the company. One address maps to company 1, another to
        ' company 3, and an address outside every served region maps to none.
        Assert.Equal({"0000000001"}, m.GetCompanyListByDepaddr("陕西省西安市雁塔区小寨东路", "碑林区钟楼", "13800000000", 0, 0).Select(Function(c) c.companyID))
        Assert.Equal({"0000000003"}, m.GetCompanyListByDepaddr("北京市东城区王府井", "", "13800000000", 0, 0).Select(Function(c) c.companyID))
        Assert.Empty(m.GetCompanyListByDepaddr("上海市黄浦区南京路", "", "13800000000", 0, 0))
    End Sub

    <Fact>
    Public Sub Blacklist_RowsInAndOutOfTheTableDriveIsBlackPhone()
        Dim bm As New ClassTaxiCallPhoneBlackManager
        ' The number is stored with spaces around it, yet IsBlackPhone finds it without them.
        Assert.Equal(1, bm.Insert(db.Sql.ConnectionString, New ClassTaxiCallPhoneBlack With {.tel = " 13700000001 ", .oprUser = 5, .reason = "骚扰"}))
        Assert.Equal(1, bm.Insert(db.Sql.ConnectionString, New ClassTaxiCallPhoneBlack With {.tel = "13700000002", .oprUser = 6, .reason = "恶意"}))
        Dim m = host.Manager
        ' The manager is given the table's rows through SetBlackPhoneList, and that list is
        ' reloaded after each change below.
        m.SetBlackPhoneList(bm.GetList(db.Sql.ConnectionString))
        Assert.True(m.IsBlackPhone("13700000001"))
        Assert.False(m.IsBlackPhone("13700000003"))
        Dim row = bm.GetClassByPhoneNum(db.Sql.ConnectionString, "13700000001")
        Assert.Equal("骚扰", row.reason)
        ' GetListByCsn filters by oprUser, so only the number entered by user 6 comes back.
        Assert.Equal({"13700000002"}, bm.GetListByCsn(db.Sql.ConnectionString, 6).Select(Function(b) b.tel))
        Assert.Equal(1, bm.Delete(db.Sql.ConnectionString, row))
        m.SetBlackPhoneList(bm.GetList(db.Sql.ConnectionString))
        Assert.False(m.IsBlackPhone("13700000001"))
        Assert.True(m.IsBlackPhone("13700000002"))
        Assert.Equal(1, bm.DeleteByFlag(db.Sql.ConnectionString, bm.GetClassByPhoneNum(db.Sql.ConnectionString, "13700000002").id))
        ' The same number appearing twice must not stop SetBlackPhoneList. Both managers still
        ' find the number that follows the duplicate.
        Dim twice As New List(Of ClassTaxiCallPhoneBlack) From {New ClassTaxiCallPhoneBlack With {.tel = "13700000004"}, New ClassTaxiCallPhoneBlack With {.tel = "13700000004"}, New ClassTaxiCallPhoneBlack With {.tel = "13700000005"}}
        m.SetBlackPhoneList(twice)
        bm.SetBlackPhoneList(twice)
        Assert.True(m.IsBlackPhone("13700000005"))
        Assert.True(bm.IsBlackPhone("13700000005"))
    End Sub

    <Fact>
    Public Sub Talk_LoginHeartbeatFloorRelayListenAndForcedInterruption()
        Dim overs As New BlockingCollection(Of Object())
        ' SpeakOverEvent fires when a talk ends. It carries the speaker's terminal id, the
        ' channel, the collected audio and the user id.
        AddHandler host.Manager.SpeakOverEvent, Sub(o, t, ch, st, et, data, uid) overs.Add({t, ch, data, uid})
        ' The console on channel 0 has the listen and force rights that the drivers on channel 1
        ' lack, as the refusals below show.
        Dim console = Login(Tid(90), 0)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        ' The heartbeat stores d1's position. d1 is the only terminal that sends one, so
        ' GetPositionList holds a single entry.
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.心跳包, Heartbeat(108.94, 34.22), EnumVoiceCmd.心跳包确认))
        Dim pos = host.Manager.GetPositionList.Single
        Assert.Equal({Tid(1), "108.94", "34.22"}, {pos.MyTerminalID, pos.MyRecLongtitude.ToString, pos.MyRecLatitude.ToString})

        ' The body of a 申请通话 is relayed to the other driver on the channel as TITCP_DATA.
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.申请通话, {9}, EnumVoiceCmd.申请通话确认))
        Assert.Equal({9}, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.TITCP_DATA)))
        ' d1 holds channel 1, so d2's request is refused.
        Assert.Equal(EnumVoiceCmdResult.失败_通道被占用, d2.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_您没有监听权限, d2.Ask(EnumVoiceCmd.监听, {1}, EnumVoiceCmd.监听确认))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.监听, {1}, EnumVoiceCmd.监听确认))
        ' The first five bytes of a voice body are a header. Only 11, 12 and 13 turn up in
        ' SpeakOverEvent's data, so the audio that is kept is what follows the header.
        Dim voice As Byte() = {2, 0, 0, 0, 0, 11, 12, 13}
        d1.Send(EnumVoiceCmd.通话, voice)
        ' The voice reaches the other driver and the listening console unchanged.
        Assert.Equal(voice, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Equal(voice, VoiceTerminal.Body(console.WaitFor(EnumVoiceCmd.通话确认)))
        ' The speaker gets no copy of its own voice.
        Assert.Null(d1.WaitFor(EnumVoiceCmd.通话确认, 300))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.结束监听, {}, EnumVoiceCmd.结束监听确认))
        ' Only the terminal holding the channel may end the talk.
        Assert.Equal(EnumVoiceCmdResult.失败_别人在占用通道您无法结束, d2.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Dim over As Object() = Nothing
        Assert.True(overs.TryTake(over, 3000))
        Assert.Equal({Tid(1), 1, Company}, {over(0), CInt(over(1)), over(3)})
        Assert.Equal({11, 12, 13}, CType(over(2), Byte()).Select(Function(b) CInt(b)))

        ' 强插: the console cuts the speaker off and talks; drivers can't force in.
        Assert.Equal(EnumVoiceCmdResult.成功, d2.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        ' d2 now holds the channel, and its voice reaches d1.
        d2.Send(EnumVoiceCmd.通话, {2, 0, 0, 0, 0, 21, 22})
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_您没有强插权限, d1.Ask(EnumVoiceCmd.强插通话, {1}, EnumVoiceCmd.强插通话确认))
        ' Forcing in on channel 1 cuts d2 off with 强制断开. After that, the console's voice goes to
        ' both drivers.
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.强插通话, {1}, EnumVoiceCmd.强插通话确认))
        Assert.NotNull(d2.WaitFor(EnumVoiceCmd.强制断开))
        console.Send(EnumVoiceCmd.通话, voice)
        Assert.Equal(voice, VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.通话确认)))
        Assert.Equal(voice, VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.通话确认)))
        ' While the force lasts, no driver can take the channel.
        Assert.Equal(EnumVoiceCmdResult.失败_当前有人在强插, d1.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.成功, console.Ask(EnumVoiceCmd.结束强插, {}, EnumVoiceCmd.结束强插确认))
        ' The next event belongs to the console, with its own audio, not to d2's cut-off talk.
        Assert.True(overs.TryTake(over, 3000))
        Assert.Equal(Tid(90), over(0))
        Assert.Equal({11, 12, 13}, CType(over(2), Byte()).Select(Function(b) CInt(b)))

        ' A talk left without 结束通话 ends after more than 3 s without voice.
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        ' No event within 2.5 s, but one within the following 4 s. That puts the idle cut-off
        ' between 2.5 and 6.5 s after the apply.
        Assert.False(overs.TryTake(over, 2500))
        Assert.True(overs.TryTake(over, 4000))
        Assert.Equal(Tid(1), over(0))
    End Sub

    <Fact>
    Public Sub Requests_FromAnUnknownUserOrTheWrongChannelAreRefused()
        ' This terminal never logs in and uses a user id the manager does not know, so each of its
        ' requests is refused with 失败_用户不存在.
        Dim stranger As New VoiceTerminal(host.Port, Tid(5), "0000000009", 1)
        terminals.Add(stranger)
        Assert.Equal(EnumVoiceCmdResult.失败_用户不存在, stranger.Ask(EnumVoiceCmd.申请通话, {}, EnumVoiceCmd.申请通话确认))
        Assert.Equal(EnumVoiceCmdResult.失败_用户不存在, stranger.Ask(EnumVoiceCmd.结束通话, {}, EnumVoiceCmd.结束通话确认))
        Dim d1 = Login(Tid(1), 1)
        ' Laid out as CallHead builds it: the source, a zero, call index 0, then the phone 123
        ' with its length.
        Dim apply As Byte() = {EnumAccessDeviceType.转接器自动发送_语音, 0, 0, 0, 3, AscW("1"), AscW("2"), AscW("3")}
        ' 获取位置信息 is the command that applies to upload call voice, and its answer is 申请上传叫车语音确认.
        ' d1 is on channel 1, not the &HFF channel the uploading device uses in the other tests,
        ' so both upload commands are refused with 失败_通道不存在.
        Assert.Equal(EnumVoiceCmdResult.失败_通道不存在, d1.Ask(EnumVoiceCmd.获取位置信息, apply, EnumVoiceCmd.申请上传叫车语音确认))
        Assert.Equal(EnumVoiceCmdResult.失败_通道不存在, d1.Ask(EnumVoiceCmd.结束上传叫车语音, apply, EnumVoiceCmd.结束上传叫车语音确认))
    End Sub

    <Fact>
    Public Sub BatchRec_JoinsAFrameSplitOverTwoReadsAndTakesTwoFramesInOneRead()
        Dim d1 = Login(Tid(1), 1)
        ' The frame is built by hand so that it can be split after byte 10, inside the terminal
        ' id.
        Dim hb As Byte() = VoiceTerminal.Frame(EnumVoiceCmd.心跳包, Tid(1), Company, 1, Heartbeat(108.9, 34.2))
        d1.SendRaw(hb.Take(10).ToArray)
        ' The pause makes the two halves arrive as separate reads, so the host must carry the
        ' first half over in remain.
        Threading.Thread.Sleep(300)
        d1.SendRaw(hb.Skip(10).ToArray)
        Dim ack = d1.WaitFor(EnumVoiceCmd.心跳包确认)
        Assert.NotNull(ack)
        Assert.Equal(EnumVoiceCmdResult.成功, CType(ack(2), EnumVoiceCmdResult))
        ' Two frames in one write must both be answered.
        d1.SendRaw(hb.Concat(VoiceTerminal.Frame(EnumVoiceCmd.申请通话, Tid(1), Company, 1, {})).ToArray)
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.心跳包确认))
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.申请通话确认))
    End Sub

    ''' <summary>
    ''' Body layout: the source byte, a zero, the 2-byte call index, the phone's length, the phone
    ''' in ASCII, then rest. Index 0 is used when applying for a new call.
    ''' </summary>
    Private Shared Function CallHead(ByVal src As EnumAccessDeviceType, ByVal index As Integer, ByVal phone As String, ParamArray rest As Byte()) As Byte()
        Dim d As New List(Of Byte) From {src, 0}
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertShortToArray(index))
        d.Add(phone.Length)
        d.AddRange(Text.Encoding.ASCII.GetBytes(phone))
        d.AddRange(rest)
        Return d.ToArray
    End Function

    ''' <summary>The transfer device applies, uploads the chunks and ends; gives the call index.</summary>
    Private Function VoiceCall(ByVal device As VoiceTerminal, ByVal src As EnumAccessDeviceType, ByVal phone As String, ByVal endResult As EnumVoiceCmdResult, ParamArray chunks As Byte()()) As Integer
        ' The apply carries one trailing byte, 0, in the place where Apply puts its sort term.
        device.Send(EnumVoiceCmd.获取位置信息, CallHead(src, 0, phone, 0))
        Dim ack = device.WaitFor(EnumVoiceCmd.申请上传叫车语音确认)
        Assert.Equal(EnumVoiceCmdResult.成功, CType(ack(2), EnumVoiceCmdResult))
        ' The new index sits in the first two body bytes, high byte first, and is read unsigned.
        ' For example, 9C and 41 give 156 * 256 + 65 = 40001.
        Dim index As Integer = ack(5) * 256 + ack(6)
        For Each c In chunks
            ' Each chunk is sent under the assigned index, and each upload must be acknowledged
            ' before the next one.
            Assert.Equal(EnumVoiceCmdResult.成功, device.Ask(EnumVoiceCmd.上传叫车语音, CallHead(src, index, phone, c), EnumVoiceCmd.上传叫车语音确认))
        Next
        Assert.Equal(endResult, device.Ask(EnumVoiceCmd.结束上传叫车语音, CallHead(src, index, phone), EnumVoiceCmd.结束上传叫车语音确认))
        Return index
    End Function

    Private Shared Function Grab(ByVal index As Integer, ByVal lng As Double, ByVal lat As Double, ByVal src As EnumAccessDeviceType) As Byte()
        Dim d As New List(Of Byte)
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertShortToArray(index))
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertInt32ToArray(CLng(lng * 100000)))
        d.AddRange(ClassLibraryGB.ModulePacket.ConvertInt32ToArray(CLng(lat * 100000)))
        ' The fixed bytes before the source are the same in every grab sent by these tests.
        d.AddRange({1, 2, AscW("v"), AscW("1"), src})
        Return d.ToArray
    End Function

    Private Shared Function Gbk(ByVal b As IEnumerable(Of Byte)) As String
        ' Text inside reply bodies is GBK-encoded.
        Return Text.Encoding.GetEncoding("GBK").GetString(b.ToArray)
    End Function

    <Fact>
    Public Sub VoiceCall_FromTheTransferDeviceGoesToTheDriversChunkByChunk()
        Dim ends As New BlockingCollection(Of Object())
        ' TaxiCallVoiceRcvEnd fires once the upload ends. It carries the phone, the index, the
        ' company id and all chunks joined together.
        AddHandler host.Manager.TaxiCallVoiceRcvEnd, Sub(o, phone, src, ch, r, id, cid, data, sn) ends.Add({phone, id, cid, data})
        ' The uploading device logs in on channel &HFF. The two drivers sit on channels 1 and 2,
        ' and both receive the call.
        Dim device = Login(Tid(99), &HFF)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 2)
        Dim index = VoiceCall(device, EnumAccessDeviceType.转接器自动发送_语音, "13800000001", EnumVoiceCmdResult.成功_正在转发语音中, {1, 2, 3}, {4, 5})
        Dim e As Object() = Nothing
        Assert.True(ends.TryTake(e, 3000))
        Assert.Equal({"13800000001", CStr(index), Company}, {e(0), CStr(e(1)), e(2)})
        Assert.Equal({1, 2, 3, 4, 5}, CType(e(3), Byte()).Select(Function(b) CInt(b)))
        ' Head of every 叫车语音下发 body: the source, the index's high and low bytes, and a zero. The
        ' chunk follows the head.
        Dim head As Byte() = {EnumAccessDeviceType.转接器自动发送_语音, index \ 256, index Mod 256, 0}
        For Each d In {d1, d2}
            Assert.Equal(head.Concat({1, 2, 3}), VoiceTerminal.Body(d.WaitFor(EnumVoiceCmd.叫车语音下发)))
        Next
        ' The uploading device itself gets nothing.
        Assert.Null(device.WaitFor(EnumVoiceCmd.叫车语音下发, 200))
        ' A driver that sends the head back is asking for its next chunk, so d1 gets 4 and 5.
        ' Asking again after the last chunk brings nothing more.
        d1.Send(EnumVoiceCmd.叫车语音下发, head)
        Assert.Equal(head.Concat({4, 5}), VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.叫车语音下发)))
        d1.Send(EnumVoiceCmd.叫车语音下发, head)
        ' d2 never answers: the first chunk comes again every 2 s, and no more after 6 s.
        Dim t0 As Date = Now
        ' The first resend to d2 arrives within 3 s and another one follows. The resends then
        ' stop, and the last one must come 3 to 8 s after the start.
        Assert.Equal(head.Concat({1, 2, 3}), VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.叫车语音下发, 3000)))
        Assert.NotNull(d2.WaitFor(EnumVoiceCmd.叫车语音下发, 3000))
        Dim last As Date = Now
        While d2.WaitFor(EnumVoiceCmd.叫车语音下发, 2500) IsNot Nothing
            last = Now
        End While
        Assert.InRange((last - t0).TotalSeconds, 3, 8)
        Assert.Null(d1.WaitFor(EnumVoiceCmd.叫车语音下发, 100))

        ' A listed number passes the apply and the chunk upload, but it is refused with 失败_叫车电话已禁止
        ' when the upload ends, and no driver gets its voice.
        host.Manager.SetBlackPhoneList(New List(Of ClassTaxiCallPhoneBlack) From {New ClassTaxiCallPhoneBlack With {.tel = "13700000009"}})
        VoiceCall(device, EnumAccessDeviceType.转接器自动发送_语音, "13700000009", EnumVoiceCmdResult.失败_叫车电话已禁止, {7})
        Assert.Null(d1.WaitFor(EnumVoiceCmd.叫车语音下发, 500))
    End Sub

    <Fact>
    Public Sub VoiceCall_NobodyFetchingNorGrabbingGivesTimeoutNoAnswerAndTheQueuedCallGoesOut()
        Dim acks As New BlockingCollection(Of Object())
        ' userCallAckEvent reports the outcome for a call index. Here acked is expected to read
        ' 超时无应答.
        AddHandler host.Manager.userCallAckEvent, Sub(o, cd, idx, phone, src, uid, acked, data) acks.Add({idx, phone, acked})
        Dim device = Login(Tid(99), &HFF)
        Dim d1 = Login(Tid(1), 1)
        ' The second call waits in a queue while the first one is out.
        Dim index = VoiceCall(device, EnumAccessDeviceType.未知, "13800000002", EnumVoiceCmdResult.成功_正在转发语音中, {1})
        Dim index2 = VoiceCall(device, EnumAccessDeviceType.未知, "13800000005", EnumVoiceCmdResult.成功_正在转发语音中, {2})
        ' d1 never fetches nor grabs the call it is sent.
        Dim a As Object() = Nothing
        ' No event within 14 s, but one within the next 5 s, so the no-answer time-out falls
        ' between 14 and 19 s.
        Assert.False(acks.TryTake(a, 14000))
        Assert.True(acks.TryTake(a, 5000))
        Assert.Equal({CStr(index), "13800000002", "超时无应答"}, {CStr(a(0)), a(1), a(2).ToString})
        Dim sent As Byte()
        ' The first call's chunk may still be resent to d1 before the queued call goes out, so
        ' frames with the first index are skipped.
        Do
            sent = VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.叫车语音下发))
        Loop While sent(1) * 256 + sent(2) = index
        Assert.Equal(index2, sent(1) * 256 + sent(2))
    End Sub

    <Fact>
    Public Sub Grab_FirstDriverWinsTheOthersAreToldAndThePassengerGetsTheSms()
        Dim acks As New BlockingCollection(Of Object())
        ' RecDriverAck reports the winning terminal, its plate, the driver's phone, the call
        ' index, the caller's phone and the pickup address.
        AddHandler host.Manager.RecDriverAck, Sub(o, tid, vno, phone, idx, cid, callPhone, ackAddr, callSrc, lng, lat) acks.Add({tid, vno, phone, CInt(idx), callPhone, ackAddr})
        Dim device = Login(Tid(99), &HFF)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        Dim d3 = Login(Tid(3), 2)
        Dim src = EnumAccessDeviceType.转接器自动发送_语音
        Dim index = VoiceCall(device, src, "13800000003", EnumVoiceCmdResult.成功_正在转发语音中, {1, 2})
        ' A second call waits in the queue until the first is grabbed.
        Dim index2 = VoiceCall(device, src, "13800000004", EnumVoiceCmdResult.成功_正在转发语音中, {3})
        ' d3, on channel 2, gets the first call. The second call is not sent while the first is
        ' still open.
        Assert.NotNull(d3.WaitFor(EnumVoiceCmd.叫车语音下发))
        Assert.Null(d3.WaitFor(EnumVoiceCmd.叫车语音下发, 500))

        ' The grab carries the index and the driver's own position.
        d1.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.964, 34.219, src))
        Dim win = d1.WaitFor(EnumVoiceCmd.司机抢单确认)
        Assert.Equal(EnumVoiceCmdResult.成功, CType(win(2), EnumVoiceCmdResult))
        Dim body = VoiceTerminal.Body(win)
        Assert.Equal(index, body(0) * 256 + body(1))
        ' The winner's answer carries the index, then a length byte and the caller's phone.
        Assert.Equal("13800000003", Gbk(body.Skip(3).Take(body(2))))

        d2.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.95, 34.26, src))
        Dim lose = d2.WaitFor(EnumVoiceCmd.司机抢单确认)
        ' A later grab of the same index is refused with 失败_订单已被抢, and its body gives the winner's
        ' plate.
        Assert.Equal(EnumVoiceCmdResult.失败_订单已被抢, CType(lose(2), EnumVoiceCmdResult))
        body = VoiceTerminal.Body(lose)
        Assert.Equal("陕A00001", Gbk(body.Skip(3).Take(body(2))))

        ' d3 never grabbed but is told the outcome. Body bytes 1 and 2 hold the index, byte 3 the
        ' plate's length, then come the plate, the address length and the address. The plate is
        ' one Chinese character (two bytes in GBK) plus six ASCII characters. So told(3) is 8, the
        ' address length is at told(12), and the address starts at byte 13.
        Dim told = VoiceTerminal.Body(d3.WaitFor(EnumVoiceCmd.软件坐标系经纬度信息回复))
        Assert.Equal(index, told(1) * 256 + told(2))
        Assert.Equal("陕A00001", Gbk(told.Skip(4).Take(told(3))))
        Dim addr As String = Gbk(told.Skip(5 + told(3)).Take(told(4 + told(3))))
        ' The address text comes back from the map process.
        Assert.StartsWith("雁塔区大雁塔街道大雁塔 雁塔路", addr)
        ' The winner is not sent this notice.
        Assert.Null(d1.WaitFor(EnumVoiceCmd.软件坐标系经纬度信息回复, 200))

        Dim a As Object() = Nothing
        Assert.True(acks.TryTake(a, 3000))
        Assert.Equal({Tid(1), "陕A00001", "13900000001", CStr(index), "13800000003", addr}, a.Select(Function(x) CStr(x)))
        Dim sms As String = ""
        Dim limit As Date = Now.AddSeconds(5)
        ' The SMS process writes on its own schedule, so the file is polled for up to 5 s.
        While Now < limit AndAlso Not sms.Contains("13800000003")
            Threading.Thread.Sleep(100)
            sms = File.ReadAllText(db.SmsFile)
        End While
        ' Each line of the file is one JSON message. The last line for the caller's number is the
        ' one checked.
        Dim sent = Newtonsoft.Json.Linq.JObject.Parse(sms.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last(Function(l) l.Contains("13800000003")))
        Assert.Equal({"13800000003"}, sent("mobile").Select(Function(m) CStr(m)))
        Assert.Equal("司机13900000001在" & addr & "接您,车牌陕A00001,雁塔出租02988880001", CStr(sent("content")))
        ' The SMS is also logged in ZenrirenYujingSms, with the index as Doc_Number, the plate as
        ' userName and the company as yuJingSite.
        Using conn = db.Open(), cmd As New SqlCommand("select Doc_Number, userName, yuJingSite from ZenrirenYujingSms where rcvPhone=@p", conn)
            cmd.Parameters.AddWithValue("@p", "13800000003")
            Using r = cmd.ExecuteReader
                Assert.True(r.Read)
                Assert.Equal({CStr(index), "陕A00001", Company}, {r(0), r(1), r(2)})
            End Using
        End Using

        ' The queued call goes out once the first is grabbed; the first call's chunk may still be resent to d3 before it.
        Dim next2 As Byte()
        Do
            next2 = VoiceTerminal.Body(d3.WaitFor(EnumVoiceCmd.叫车语音下发))
        Loop While next2(1) * 256 + next2(2) = index
        Assert.Equal(index2, next2(1) * 256 + next2(2))
    End Sub

    ''' <summary>
    ''' Writes a call row directly, then reads its sn back as the largest sn. That holds because
    ''' xUnit runs the tests of one class one at a time. oprState 添加 marks the object as new for
    ''' BatchTaxiCallMsgTmpAdd.
    ''' </summary>
    Private Function AddCallRow(ByVal tcm As ClassTaxiCallMsg) As ClassTaxiCallMsg
        Using conn = db.Open()
            Using cmd As New SqlCommand("insert into taxiCallMsg (callPhone, depAddr, destAddr, callType, callDate, yuYueDate, callContent, callSrc, isAcked) values (@p, @d, @t, @ty, @cd, @yd, @c, @s, @a)", conn)
                cmd.Parameters.AddWithValue("@p", tcm.callPhone)
                cmd.Parameters.AddWithValue("@d", tcm.depAddr)
                cmd.Parameters.AddWithValue("@t", tcm.destAddr)
                cmd.Parameters.AddWithValue("@ty", CByte(tcm.callType))
                cmd.Parameters.AddWithValue("@cd", tcm.callDate)
                cmd.Parameters.AddWithValue("@yd", tcm.yuYueDate)
                cmd.Parameters.AddWithValue("@c", tcm.callContent)
                cmd.Parameters.AddWithValue("@s", CByte(tcm.callSrc))
                cmd.Parameters.AddWithValue("@a", CByte(tcm.isAcked))
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand("select max(sn) from taxiCallMsg", conn)
                tcm.sn = CInt(cmd.ExecuteScalar)
            End Using
        End Using
        tcm.oprState = EnumDatabaseOprState.添加
        Return tcm
    End Function

    ''' <summary>
    ''' Returns the row's callID and depAddr as the manager left them.
    ''' </summary>
    Private Function CallRow(ByVal sn As Integer) As Object()
        Using conn = db.Open(), cmd As New SqlCommand("select callID, depAddr from taxiCallMsg where sn=@sn", conn)
            cmd.Parameters.AddWithValue("@sn", sn)
            Using r = cmd.ExecuteReader
                Assert.True(r.Read)
                Return {CInt(r(0)), CStr(r(1))}
            End Using
        End Using
    End Function

    <Fact>
    Public Sub TextCall_GoesToTheCompanysDriversAndTheRowGetsItsIndex()
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        ' callType and yuYueDate are set so that the text sent to drivers carries the booking
        ' time.
        Dim booked = AddCallRow(New ClassTaxiCallMsg With {.callPhone = "13800000010", .depAddr = "陕西省西安市雁塔区小寨东路", .destAddr = "钟楼",
            .callType = EnumTaxiCallType.预约叫车, .callDate = New Date(2026, 1, 1, 8, 0, 0), .yuYueDate = New Date(2026, 12, 20, 9, 30, 0), .callContent = "带行李", .callSrc = EnumAccessDeviceType.Web})
        Dim nowhere = AddCallRow(New ClassTaxiCallMsg With {.callPhone = "13800000011", .depAddr = "上海市黄浦区南京路", .destAddr = "外滩", .callSrc = EnumAccessDeviceType.Web})
        ' The second row's address is outside every served region.
        host.Manager.BatchTaxiCallMsgTmpAdd(New List(Of ClassTaxiCallMsg) From {booked, nowhere}, False, False)
        For Each d In {d1, d2}
            ' Body: the source, the call id in two bytes, the text's length in two bytes, then the
            ' GBK text.
            Dim body = VoiceTerminal.Body(d.WaitFor(EnumVoiceCmd.非语音叫车下发))
            Assert.Equal(EnumAccessDeviceType.Web, CType(body(0), EnumAccessDeviceType))
            ' The index sent to drivers is the callID written back to the row.
            Assert.Equal(CallRow(booked.sn)(0), body(1) * 256 + body(2))
            Assert.Equal("预约叫车,预约日期:12月20日 09时30分,从小寨东路,到,钟楼,叫车内容:带行李", Gbk(body.Skip(5).Take(body(3) * 256 + body(4))))
        Next
        ' depAddr in the row is shortened to the part that appears in the sent text.
        Assert.Equal("小寨东路", CallRow(booked.sn)(1))
        ' A call that no company serves gets -2 as its callID.
        Assert.Equal(-2, CallRow(nowhere.sn)(0))
    End Sub

    <Fact>
    Public Sub TextCall_GrabbedWithoutAnAddressStillTellsTheOthersAndSendsTheSms()
        ' Nothing listens on loopback port 1, so the address lookup fails for this test only.
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:1")
        Dim acks As New BlockingCollection(Of String)
        AddHandler host.Manager.RecDriverAck, Sub(o, tid, vno, phone, idx, cid, callPhone, ackAddr, callSrc, lng, lat) acks.Add(tid)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        ' Companies for the departure region come from the manager, and the call goes to the first
        ' one.
        Dim companies = host.Manager.GetCompanyListByDepaddr("陕西省西安市雁塔区", "", "", 0, 0)
        Dim tcm = AddCallRow(New ClassTaxiCallMsg With {.callPhone = "13800000012", .depAddr = "小寨", .destAddr = "钟楼", .callSrc = EnumAccessDeviceType.微信叫车})
        ' BatchNonVoiceCall returns 已应答_成功确认 once the call is sent, and the callID it writes to
        ' the row is the index the drivers grab.
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, host.Manager.BatchNonVoiceCall(companies(0), tcm, tcm.callPhone, "小寨", "钟楼", False, False, False, "test"))
        Dim index As Integer = CallRow(tcm.sn)(0)
        Assert.NotNull(d2.WaitFor(EnumVoiceCmd.非语音叫车下发))
        d1.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.964, 34.219, EnumAccessDeviceType.微信叫车))
        Assert.Equal(EnumVoiceCmdResult.成功, CType(d1.WaitFor(EnumVoiceCmd.司机抢单确认)(2), EnumVoiceCmdResult))
        ' The 15 s wait leaves time for the failed address lookup. d2 is still told the winner's
        ' plate.
        Dim told = VoiceTerminal.Body(d2.WaitFor(EnumVoiceCmd.软件坐标系经纬度信息回复, 15000))
        Assert.Equal("陕A00001", Gbk(told.Skip(4).Take(told(3))))
        Dim a As String = Nothing
        Assert.True(acks.TryTake(a, 3000))
        Assert.Equal(Tid(1), a)
        ' A second grab of the same index is refused.
        d2.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.964, 34.219, EnumAccessDeviceType.微信叫车))
        Assert.Equal(EnumVoiceCmdResult.失败_订单已被抢, CType(d2.WaitFor(EnumVoiceCmd.司机抢单确认)(2), EnumVoiceCmdResult))
    End Sub

    <Fact>
    Public Sub TextCall_CancelledByThePassenger()
        Dim d1 = Login(Tid(1), 1)
        Dim companies = host.Manager.GetCompanyListByDepaddr("陕西省西安市雁塔区", "", "", 0, 0)
        ' The row is already marked 用户取消订单, so BatchNonVoiceCall returns that result and sends
        ' nothing.
        Dim cancelled = AddCallRow(New ClassTaxiCallMsg With {.callPhone = "13800000013", .depAddr = "小寨", .destAddr = "钟楼", .callSrc = EnumAccessDeviceType.Web, .isAcked = EnumTaxiCallAckResult.用户取消订单})
        Assert.Equal(EnumTaxiCallAckResult.用户取消订单, host.Manager.BatchNonVoiceCall(companies(0), cancelled, cancelled.callPhone, "小寨", "钟楼", False, False, False, "test"))
        Assert.Null(d1.WaitFor(EnumVoiceCmd.非语音叫车下发, 500))
        ' An ack record is still written, with the call's id, the company and an empty terminal
        ' id.
        Dim ack = New ClassTaxiDriverAckInfoManager().GetAckInfoLastestByCallPhone(db.Sql.ConnectionString, "13800000013")
        Assert.Equal({CStr(CallRow(cancelled.sn)(0)), Company, ""}, {CStr(ack.callId), ack.companyID, ack.ackTid})

        ' Cancelled after it went out: the grabbing driver is told the passenger cancelled.
        Dim later = AddCallRow(New ClassTaxiCallMsg With {.callPhone = "13800000014", .depAddr = "小寨", .destAddr = "钟楼", .callSrc = EnumAccessDeviceType.Web})
        host.Manager.BatchNonVoiceCall(companies(0), later, later.callPhone, "小寨", "钟楼", False, False, False, "test")
        Dim index As Integer = CallRow(later.sn)(0)
        Assert.NotNull(d1.WaitFor(EnumVoiceCmd.非语音叫车下发))
        ' The cancel is written to the table after the call went out. The manager sees it when the
        ' grab arrives.
        Using conn = db.Open(), cmd As New SqlCommand("update taxiCallMsg set isAcked=@a where sn=@sn", conn)
            cmd.Parameters.AddWithValue("@a", CByte(EnumTaxiCallAckResult.用户取消订单))
            cmd.Parameters.AddWithValue("@sn", later.sn)
            cmd.ExecuteNonQuery()
        End Using
        d1.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.964, 34.219, EnumAccessDeviceType.Web))
        ' Instead of a grab answer, d1 gets 乘客取消订单, whose body holds the index, a length byte and
        ' the GBK text.
        Dim body = VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.乘客取消订单))
        Assert.Equal(index, body(0) * 256 + body(1))
        Assert.Equal("乘客取消订单", Gbk(body.Skip(3).Take(body(2))))
    End Sub

    ''' <summary>
    ''' Applies for a call without uploading and returns the new index from bytes 5 and 6 of the
    ''' ack. sortTerm fills the byte after the phone.
    ''' </summary>
    Private Shared Function Apply(ByVal device As VoiceTerminal, ByVal phone As String, Optional ByVal sortTerm As Byte = 0) As Integer
        device.Send(EnumVoiceCmd.获取位置信息, CallHead(EnumAccessDeviceType.转接器自动发送_语音, 0, phone, sortTerm))
        Dim ack = device.WaitFor(EnumVoiceCmd.申请上传叫车语音确认)
        Return ack(5) * 256 + ack(6)
    End Function

    <Fact>
    Public Sub VoiceHash_SavedTwiceKeepsTheLastCallIndexOverARestart()
        Dim device = Login(Tid(99), &HFF)
        Apply(device, "13800000020")
        ' Saving after each call means the second save must replace the first one's older counter.
        host.Manager.SaveVoiceHash()
        Dim last = Apply(device, "13800000021")
        host.Manager.SaveVoiceHash()
        ' A second manager reads the saved counters, as it would after a restart. Its host listens
        ' on a new port beside the first.
        Dim m2 As New ClassTaxiVoiceManager(False, SmsModel)
        m2.INitZipCode(db.Sql.ConnectionString)
        m2.ReadVoiceHash()
        Using host2 As New TaxiVoiceHost(m2, db.Sql.ConnectionString), device2 As New VoiceTerminal(host2.Port, Tid(99), Company, &HFF)
            Assert.Equal(EnumVoiceCmdResult.成功, device2.Ask(EnumVoiceCmd.登陆确认, {}, EnumVoiceCmd.登陆确认))
            ' The counter resumes at one past the last index saved.
            Assert.Equal(last + 1, Apply(device2, "13800000022"))
        End Using
    End Sub

    <Fact>
    Public Sub CallIndexAbove32767_IsUploadedAndGrabbed()
        ' ReadVoiceHash loads this file beside the library's assembly, and the test writes the
        ' company's counter there as 40000.
        Dim memFile = Path.Combine(Path.GetDirectoryName(GetType(ClassTaxiVoiceManager).Assembly.Location), "voiceHash.mem")
        Dim saved As New Hashtable From {{Company, New ClassTaxiUserIDCallID(Company, 40000)}}
        Assert.True(ModulePublicFunction.SaveMemFileFromHashtable(memFile, saved, "test"))
        host.Manager.ReadVoiceHash()
        Dim device = Login(Tid(99), &HFF)
        Dim d1 = Login(Tid(1), 1)
        Dim src = EnumAccessDeviceType.转接器自动发送_语音
        Dim index = VoiceCall(device, src, "13800000023", EnumVoiceCmdResult.成功_正在转发语音中, {1}, {2})
        ' 40001 is above 32767, so the index must survive as an unsigned two-byte value through
        ' the apply, the upload, the chunk request and the grab.
        Assert.Equal(40001, index)
        Dim head = VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.叫车语音下发)).Take(4).ToArray
        d1.Send(EnumVoiceCmd.叫车语音下发, head)
        ' Sending back the first four body bytes brings the second chunk, {2}, which shows the
        ' index in the head is read back correctly.
        Assert.Equal(New Byte() {2}, VoiceTerminal.Body(d1.WaitFor(EnumVoiceCmd.叫车语音下发)).Skip(4).ToArray)
        d1.Send(EnumVoiceCmd.司机抢单, Grab(index, 108.964, 34.219, src))
        Assert.Equal(EnumVoiceCmdResult.成功, CType(d1.WaitFor(EnumVoiceCmd.司机抢单确认)(2), EnumVoiceCmdResult))
    End Sub

    <Fact>
    Public Sub CarPool_ZoneRequestsCountsHeartbeatTailAndCancel()
        ' The zone's points form a rectangle from 108.8 to 109.1 and from 34.1 to 34.4, which
        ' contains the position used below.
        Using conn = db.Open(), cmd As New SqlCommand("insert into TaxiZone (companyID, infoName, points) values (@c, @n, @p)", conn)
            cmd.Parameters.AddWithValue("@c", Company)
            cmd.Parameters.AddWithValue("@n", "1-小寨-拼车区")
            cmd.Parameters.AddWithValue("@p", "[[108.8,34.1],[109.1,34.1],[109.1,34.4],[108.8,34.4]]")
            cmd.ExecuteNonQuery()
        End Using
        Dim calls As New BlockingCollection(Of EnumAccessDeviceType)
        AddHandler host.Manager.TaxiCall, Sub(o, phone, s, ch, r, id, cid, data, lng, lat) calls.Add(s)
        Dim device = Login(Tid(99), &HFF)
        Dim d1 = Login(Tid(1), 1)
        Dim d2 = Login(Tid(2), 1)
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.心跳包, Heartbeat(108.95, 34.22), EnumVoiceCmd.心跳包确认))
        ' A request body is the command byte, then the 8 position bytes taken from Heartbeat, then
        ' the GPS validity byte.
        Dim request = Function(cmd As EnumTaxiPinCheRequestCmd, valid As EnumIsValideGps) Heartbeat(108.95, 34.22).Take(8).Prepend(CByte(cmd)).Append(CByte(valid)).ToArray
        ' For the same driver and position, 有定位 is refused and 高精度 is accepted.
        Assert.Equal(EnumVoiceCmdResult.失败, d1.Ask(EnumVoiceCmd.拼车状态请求, request(EnumTaxiPinCheRequestCmd.上车拼车, EnumIsValideGps.有定位), EnumVoiceCmd.拼车状态请求应答))
        ' d2 has sent no heartbeat, and its request is not accepted.
        Assert.NotEqual(EnumVoiceCmdResult.成功, d2.Ask(EnumVoiceCmd.拼车状态请求, request(EnumTaxiPinCheRequestCmd.上车拼车, EnumIsValideGps.高精度), EnumVoiceCmd.拼车状态请求应答))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.拼车状态请求, request(EnumTaxiPinCheRequestCmd.上车拼车, EnumIsValideGps.高精度), EnumVoiceCmd.拼车状态请求应答))
        ' The byte after the phone is 1 here, and the call is raised through TaxiCall with the
        ' source 电话拼车.
        Apply(device, "13800000030", AscW("1"))
        Dim callSrc As EnumAccessDeviceType
        Assert.True(calls.TryTake(callSrc, 3000))
        Assert.Equal(EnumAccessDeviceType.电话拼车, callSrc)

        ' Reports the passenger count.
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.拼车人数_完成上报, {2, 0}, EnumVoiceCmd.拼车人数_完成上报应答))
        ' Leaving is refused until a heartbeat carries the 在拼车状态 tail. After that it is accepted,
        ' and a heartbeat with 不是拼车状态 follows.
        Assert.NotEqual(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.拼车状态请求, request(EnumTaxiPinCheRequestCmd.下车退出拼车, EnumIsValideGps.高精度), EnumVoiceCmd.拼车状态请求应答))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.心跳包, Heartbeat(108.95, 34.22, EnumIsPinCheStatus.在拼车状态, 0), EnumVoiceCmd.心跳包确认))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.拼车状态请求, request(EnumTaxiPinCheRequestCmd.下车退出拼车, EnumIsValideGps.高精度), EnumVoiceCmd.拼车状态请求应答))
        Assert.Equal(EnumVoiceCmdResult.成功, d1.Ask(EnumVoiceCmd.心跳包, Heartbeat(108.95, 34.22, EnumIsPinCheStatus.不是拼车状态), EnumVoiceCmd.心跳包确认))

        ' The number given is the last eleven digits of Tid(1), and the cancel reaches d1 with 300
        ' in the first two body bytes.
        host.Manager.SendPincheCancelCmd(Company, "13900000001", 300)
        Dim cancel = d1.WaitFor(EnumVoiceCmd.TITCPSendPincheCancel)
        Assert.NotNull(cancel)
        Assert.Equal(300, VoiceTerminal.Body(cancel)(0) * 256 + VoiceTerminal.Body(cancel)(1))
    End Sub

    <Fact>
    Public Sub TaxiCallMsg_ToBytesLaysOutTheCall()
        Dim tcm As New ClassTaxiCallMsg With {.depLng = 108.94512, .depLat = 34.26, .depAddr = "钟楼", .destLng = 108.964, .destLat = 34.219, .destAddr = "大雁塔",
            .personCount = 2, .callType = EnumTaxiCallType.预约叫车, .yuYueDate = New Date(2026, 12, 20, 9, 30, 5), .xiaoFei = 5, .callID = 40001}
        Assert.Equal("10-89-45-12-03-42-60-00-04-D6-D3-C2-A5-10-89-64-00-03-42-19-00-06-B4-F3-D1-E3-CB-FE-02-01-20-26-12-20-09-30-05-05-9C-41",
                     BitConverter.ToString(tcm.ToBytes))
    End Sub
End Class
