Imports System.Data.SqlClient
Imports WindowsControlLibrary.Voice
Imports ClassLibraryGB.ModulePacket
Imports WindowsControlLibrary.ModulePublicFunction

''' <summary>
''' One SQL Server seeded from netcall.sql plus the AMapStub are shared by every test in the class.
''' Rows written by one test stay for the next, which is why each test uses its own passenger tid.
''' </summary>
Public Class NetCallFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/netcall.sql")
    Public ReadOnly AMap As New StandInProcess("stubs/AMapStub/bin/Debug/net48/AMapStub.exe", "")

    Public Function Exec(ByVal sql As String, ParamArray args As Object()) As Integer
        Using c As New SqlConnection(Me.Sql.ConnectionString)
            c.Open()
            Using cmd As New SqlCommand(sql, c)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Return cmd.ExecuteNonQuery
            End Using
        End Using
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Using c As New SqlConnection(Me.Sql.ConnectionString)
            c.Open()
            Using cmd As New SqlCommand(sql, c)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
        AMap.Dispose()
    End Sub
End Class

''' <summary>
''' Each test gets a fresh server and host from the constructor, but shares the fixture's database
''' and AMap process.
''' </summary>
Public Class NetCallJobsTests
    Implements IClassFixture(Of NetCallFixture)
    Implements IDisposable
    Private Const Company As String = "NC00000001"
    Private Const Drv1 As String = "13800000001"
    Private Const Drv2 As String = "13800000002"
    Private Const Drv3 As String = "13800000003"
    Private Const Drv4 As String = "13800000004"
    ''' <summary>
    ''' The reference point for calls, positions and track rows.
    ''' </summary>
    Private Const Lng As Double = 108.947
    Private Const Lat As Double = 34.261
    Private ReadOnly db As NetCallFixture
    Private ReadOnly host As NetCallHost
    Private ReadOnly apps As New List(Of NetCallApp)
    Private ReadOnly server As ClassTaxiNetCallServer

    Public Sub New(ByVal fixture As NetCallFixture)
        db = fixture
        ' Reset for every test because the AMap-down test points gaoDeUrl at a dead port.
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & fixture.AMap.Port)
        ' The server is built before the host, so the host's handler is attached to this instance.
        server = NewServer(EnumUserLocationNum.普通用户)
        host = New NetCallHost(server)
    End Sub

    Private Function NewServer(ByVal location As EnumUserLocationNum) As ClassTaxiNetCallServer
        ' The location is passed straight in. Finish_XiAnBranchFareBands builds a server with
        ' 西安分公司 and expects different fares.
        Dim s As New ClassTaxiNetCallServer(False, db.Sql.ConnectionString, "key", location)
        Dim users As New ClassTaxiCallUserinfoManager(False)
        ' Users are loaded from the database before being handed to the server.
        users.Init(db.Sql.ConnectionString)
        s.SetZipCodeManager(New ClassZipCodeManager, New ClassTaxiCompanyInfoManager, users)
        Return s
    End Function

    ''' <summary>
    ''' Closes every app and the host, ending their reader threads and freeing their ports.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each a In apps
            a.Dispose()
        Next
        host.Dispose()
    End Sub

    ''' <summary>
    ''' Each app is tracked for Dispose. h defaults to this test's host.
    ''' </summary>
    Private Function App(ByVal tid As String, ByVal deviceType As EnumAccessDeviceType, Optional ByVal h As NetCallHost = Nothing) As NetCallApp
        Dim a As New NetCallApp(If(h, host).Port, tid, deviceType)
        apps.Add(a)
        Return a
    End Function

    ''' <summary>
    ''' Sends one position and waits for its ack by serial, so the server knows where the driver is
    ''' and whether it is loaded before any call.
    ''' </summary>
    Private Function Driver(ByVal tid As String, Optional ByVal lngAt As Double = Lng, Optional ByVal latAt As Double = Lat, Optional ByVal loadOn As EnumLoadOnState = EnumLoadOnState.反转,
                            Optional ByVal h As NetCallHost = Nothing) As NetCallApp
        Dim a As NetCallApp = App(tid, EnumAccessDeviceType.网约车安卓司机端, h)
        Dim sn As UShort = a.Send(EnumAppUdpCmd.定位信息上传, Pos(lngAt, latAt, 30, loadOn))
        Assert.NotNull(a.WaitFor(EnumAppUdpCmd.应答定位信息上传, Function(f) f.Word(0) = sn))
        Return a
    End Function

    ''' <summary>
    ''' Time, then longitude and latitude times 100000, then speed times 10, all in BCD. Example:
    ''' 108.947 becomes 10894700 and 42.5 becomes 425. loadOn sits among the seven trailing bytes.
    ''' </summary>
    Private Shared Function Pos(ByVal lngAt As Double, ByVal latAt As Double, ByVal speed As Double, Optional ByVal loadOn As EnumLoadOnState = EnumLoadOnState.反转) As Byte()
        Dim d As New List(Of Byte)
        d.AddRange(GetBCDArray(Now.ToString("yyyyMMddHHmmss")))
        d.AddRange(GetBCDArray(CLng(lngAt * 100000), 8, ""))
        d.AddRange(GetBCDArray(CLng(latAt * 100000), 8, ""))
        d.AddRange(GetBCDArray(CLng(speed * 10), 4, ""))
        d.AddRange({0, 100, 1, 0, 90, CByte(loadOn), 120})
        Return d.ToArray
    End Function

    ''' <summary>
    ''' A one-byte length prefix. A string over 255 bytes makes CByte throw OverflowException.
    ''' </summary>
    Private Shared Function Str(ByVal s As String) As Byte()
        Dim b As Byte() = ConvertStringToArray(s)
        Dim r As New List(Of Byte) From {CByte(b.Length)}
        r.AddRange(b)
        Return r.ToArray
    End Function

    ''' <summary>
    ''' A position, then origin coordinates and "钟楼", destination coordinates and "大雁塔", the call
    ''' time, xiaoFei, and the company id last. xiaoFei shows up in the fare: Trip(d, p, 5) adds 5
    ''' to the day and night formulas.
    ''' </summary>
    Private Shared Function CallContent(ByVal companyId As String, Optional ByVal xiaoFei As Byte = 0) As Byte()
        Dim d As New List(Of Byte)(Pos(Lng, Lat, 0))
        d.AddRange(GetBCDArray(CLng(Lng * 100000), 8, ""))
        d.AddRange(GetBCDArray(CLng(Lat * 100000), 8, ""))
        d.AddRange(Str("钟楼"))
        d.AddRange(GetBCDArray(CLng(108.964 * 100000), 8, ""))
        d.AddRange(GetBCDArray(CLng(34.219 * 100000), 8, ""))
        d.AddRange(Str("大雁塔"))
        d.Add(2)
        d.Add(0)
        d.AddRange(GetBCDArray(Now.ToString("yyyyMMddHHmmss")))
        d.Add(xiaoFei)
        d.AddRange(GetBCDArray(520, 6, ""))
        d.AddRange(Str(companyId))
        Return d.ToArray
    End Function

    ''' <summary>The passenger calls; returns the ack (serial, result, call index, reason).</summary>
    Private Function PassengerCall(ByVal p As NetCallApp, Optional ByVal companyId As String = Company, Optional ByVal xiaoFei As Byte = 0) As AppFrame
        Dim sn As UShort = p.Send(EnumAppUdpCmd.乘客呼叫出租车, CallContent(companyId, xiaoFei))
        Return p.WaitFor(EnumAppUdpCmd.应答乘客呼叫出租车, Function(f) f.Word(0) = sn)
    End Function

    ''' <summary>
    ''' Content is a position at speed 20 followed by the two-byte call index.
    ''' </summary>
    Private Shared Function Grab(ByVal d As NetCallApp, ByVal callIndex As Integer, Optional ByVal lngAt As Double = Lng, Optional ByVal latAt As Double = Lat) As AppFrame
        Dim c As New List(Of Byte)(Pos(lngAt, latAt, 20))
        c.AddRange(ConvertShortToArray(callIndex))
        Dim sn As UShort = d.Send(EnumAppUdpCmd.司机抢单, c.ToArray)
        Return d.WaitFor(EnumAppUdpCmd.应答司机抢单, Function(f) f.Word(0) = sn)
    End Function

    <Fact>
    Public Sub Position_IsAckedWithTheSerialDecodedAndPutInTheDriversCompany()
        Dim got As ClassSendMsg = Nothing
        AddHandler server.RecPosition, Sub(s, p, aub, dst, t, vsn) got = p
        Dim d As NetCallApp = App(Drv1, EnumAccessDeviceType.网约车安卓司机端)
        Dim sn As UShort = d.Send(EnumAppUdpCmd.终端登录, {})
        ' Login must succeed before the position is sent.
        Assert.NotNull(d.WaitFor(EnumAppUdpCmd.应答终端登录, Function(f) f.Word(0) = sn AndAlso f.Content(2) = EnumTaxiCallAckResult.已应答_成功确认))
        sn = d.Send(EnumAppUdpCmd.定位信息上传, Pos(108.96, 34.279, 42.5))
        Assert.NotNull(d.WaitFor(EnumAppUdpCmd.应答定位信息上传, Function(f) f.Word(0) = sn))
        ' Five decimal places match the ×100000 scaling of the coordinates.
        Assert.Equal(108.96, got.MyRecLongtitude, 5)
        Assert.Equal(34.279, got.MyRecLatitude, 5)
        ' 42.5 comes back as 42 because CInt rounds half to even.
        Assert.Equal(42, CInt(got.MyRecSpeed))
        ' The position lands in Company's list, so the server must tie Drv1 to Company.
        Dim list = server.companyManager.GetAndroidUdpComany(Company).GetCompanyPositionList
        Assert.Equal({Drv1}, list.Select(Function(m) m.MyTerminalID).ToArray)
    End Sub

    <Fact>
    Public Sub PassengerCall_AcksWithACallIndexAndNotifiesOnlyApprovedEmptyDriversInTheBox()
        Dim d1 As NetCallApp = Driver(Drv1)
        ' 0.002° off on both axes is still inside the search box. d4, 0.1° east, is outside it.
        Dim d2 As NetCallApp = Driver(Drv2, Lng + 0.002, Lat + 0.002)
        ' d3 stands on the call point, so its silence does not come from distance. The test name
        ' puts it on approval.
        Dim d3 As NetCallApp = Driver(Drv3)
        Dim d4 As NetCallApp = Driver(Drv4, Lng + 0.1, Lat)
        Dim loaded As NetCallApp = Driver("13800000005", Lng, Lat, EnumLoadOnState.满载)
        Dim p As NetCallApp = App("13900000009", EnumAccessDeviceType.网约车安卓乘客端)
        Dim ack As AppFrame = PassengerCall(p)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(ack.Content(2), EnumTaxiCallAckResult))
        Dim callIndex As Integer = ack.Word(3)
        Assert.True(callIndex > 0)
        For Each d In {d1, d2}
            Dim n As AppFrame = d.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车)
            Assert.NotNull(n)
            ' The call index is the notice's last two bytes.
            Assert.Equal(callIndex, n.Word(n.Content.Length - 2))
        Next
        For Each d In {d3, d4, loaded}
            ' 300 ms is enough to show no notice is coming.
            Assert.Null(d.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车, Nothing, 300))
        Next
    End Sub

    <Fact>
    Public Sub PassengerCall_Refusals_Blacklisted_UnknownCompany_Malformed()
        Dim p As NetCallApp = App("13900000008", EnumAccessDeviceType.网约车安卓乘客端)
        ' An unknown company gives 当地无服务. The blacklist is then matched on the passenger's tid.
        Assert.Equal(EnumTaxiCallAckResult.当地无服务, CType(PassengerCall(p, "NC99999999").Content(2), EnumTaxiCallAckResult))
        server.SetBlackPhoneList(New List(Of ClassTaxiCallPhoneBlack) From {New ClassTaxiCallPhoneBlack With {.tel = p.Tid}})
        Assert.Equal(EnumTaxiCallAckResult.失败_已禁用, CType(PassengerCall(p).Content(2), EnumTaxiCallAckResult))
        ' Only the first 20 bytes of a position: too short to be a call, so the server answers
        ' 失败_包格式错误.
        Dim sn As UShort = p.Send(EnumAppUdpCmd.乘客呼叫出租车, Pos(Lng, Lat, 0).Take(20).ToArray)
        Dim bad As AppFrame = p.WaitFor(EnumAppUdpCmd.应答乘客呼叫出租车, Function(f) f.Word(0) = sn)
        Assert.Equal(EnumTaxiCallAckResult.失败_包格式错误, CType(bad.Content(2), EnumTaxiCallAckResult))
    End Sub

    <Fact>
    Public Sub Grab_FirstDriverWinsThePassengerGetsThePlateLaterOnesFail()
        Dim acked As New List(Of String)
        Dim addr As String = Nothing
        ' Collects the plate of each successful ack. The address is recorded only alongside a
        ' success.
        AddHandler server.RecDriverAckOrder, Sub(s, pos, ci, result, vno, auccm, dt, driverAddr, di, ti)
                                                 If result = EnumTaxiCallAckResult.已应答_成功确认 Then acked.Add(vno) : addr = driverAddr
                                             End Sub
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim d2 As NetCallApp = Driver(Drv2)
        Dim p As NetCallApp = App("13900000007", EnumAccessDeviceType.网约车安卓乘客端)
        Dim callIndex As Integer = PassengerCall(p).Word(3)
        Dim won As AppFrame = Grab(d1, callIndex)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(won.Content(2), EnumTaxiCallAckResult))
        Assert.Equal(callIndex, won.Word(3))
        Dim told As AppFrame = p.WaitFor(EnumAppUdpCmd.通知乘客抢单结果)
        Assert.Equal(callIndex, told.Word(0))
        ' The plate is a length-prefixed string whose length is at offset 2.
        Assert.Equal("陕A10001", GetStringFromByteArray(told.Content, told.Content(2), 3))
        Dim taken As AppFrame = d2.WaitFor(EnumAppUdpCmd.通知司机抢单结果)
        Assert.Equal({callIndex, CInt(EnumTaxiCallAckResult.失败_订单已被抢)}, {taken.Word(0), CInt(taken.Content(2))})
        ' The winner gets the grab ack only, never a lost-order notice.
        Assert.Null(d1.WaitFor(EnumAppUdpCmd.通知司机抢单结果, Nothing, 500))
        Dim lost As AppFrame = Grab(d2, callIndex)
        Assert.NotEqual(EnumTaxiCallAckResult.已应答_成功确认, CType(lost.Content(2), EnumTaxiCallAckResult))
        ' An index the server never issued gives 失败_订单已失效.
        Assert.Equal(EnumTaxiCallAckResult.失败_订单已失效, CType(Grab(d2, callIndex + 100).Content(2), EnumTaxiCallAckResult))
        ' The ack-order event can come after the grab ack because it carries the AMap address, so
        ' the test polls up to 15 s.
        Dim limit As Date = Now.AddSeconds(15)
        While addr Is Nothing AndAlso Now < limit
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal({"陕A10001"}, acked.ToArray)
        Assert.Contains("钟楼", addr)
    End Sub
    ''' <summary>Call, grab by the driver, pickup; returns the call index.</summary>
    Private Function Trip(ByVal d As NetCallApp, ByVal p As NetCallApp, Optional ByVal xiaoFei As Byte = 0) As Integer
        Dim callIndex As Integer = PassengerCall(p, Company, xiaoFei).Word(3)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(Grab(d, callIndex).Content(2), EnumTaxiCallAckResult))
        Dim c As New List(Of Byte)(Pos(Lng, Lat, 20))
        c.AddRange(ConvertShortToArray(callIndex))
        Dim sn As UShort = d.Send(EnumAppUdpCmd.司机确认接到乘客, c.ToArray)
        Assert.Equal(callIndex, d.WaitFor(EnumAppUdpCmd.应答司机确认接到乘客, Function(f) f.Word(0) = sn).Word(2))
        Return callIndex
    End Function

    ''' <summary>Track points of the vehicle now, in the current month's table.</summary>
    Private Sub Track(ByVal vsn As Integer, ParamArray lats As Double())
        ' Inserts one row per latitude into this month's planetdata table, all at the same time
        ' and longitude.
        Dim tbl As String = GetTableName(Now, EnumTableName.planetdata, EnumTableStoreType.byMonth)
        For Each la In lats
            db.Exec("INSERT INTO " & tbl & " (VehicleSN, SystemTime, IsNavigation, PlanetTime, Longitude, Latitude, Speed, Direction, oil, BigLongitude, BigLatitude, mile, LoadedOn, PowerOn, temp, altitude, voltage) " &
                    "VALUES (@p0, @p1, 1, @p1, @p2, @p3, 30, 0, 0, @p2, @p3, 0, 1, 1, 0, 0, 12)", vsn, Now, Lng, la)
        Next
        ' The 1.1 s pause puts whatever follows at a later second than the rows just written.
        Threading.Thread.Sleep(1100)
    End Sub

    ''' <summary>
    ''' Sums GetDistance between consecutive points at the fixed longitude, so the expected km uses
    ''' the same function the test compares against.
    ''' </summary>
    Private Shared Function TrackKm(ParamArray lats As Double()) As Decimal
        Dim d As Double = 0
        For i As Integer = 1 To lats.Length - 1
            d += Mapx.ModuleMapx.GetDistance(Lng, lats(i - 1), Lng, lats(i))
        Next
        Return CDec(d)
    End Function

    Private Sub SetNight(ByVal startMinutes As Integer, ByVal endMinutes As Integer, Optional ByVal gbPrice As Decimal = 1.6D)
        ' Times are written as HHmm relative to now. Example at 10:00: (3, −3) gives 1003 to 0957,
        ' leaving now outside, so the day fare applies. (20, 10) gives 1020 to 1010, a window
        ' across midnight that still holds now, so the night fare applies.
        db.Exec("UPDATE TaxiFeeSet SET nightStartTime=@p0, nightEndTime=@p1, dayGBPrice=@p2", Now.AddMinutes(startMinutes).ToString("HHmm"), Now.AddMinutes(endMinutes).ToString("HHmm"), gbPrice)
    End Sub

    ''' <summary>The driver ends the trip; returns distance and fee in hundredths from the driver's ack, after the passenger's notice.</summary>
    Private Shared Function Finish(ByVal d As NetCallApp, ByVal p As NetCallApp, ByVal callIndex As Integer) As Long()
        ' A position, the call index and cash as the pay mode.
        Dim c As New List(Of Byte)(Pos(Lng, Lat, 0))
        c.AddRange(ConvertShortToArray(callIndex))
        c.Add(EnumTaxiPayMode.现金交易)
        Dim sn As UShort = d.Send(EnumAppUdpCmd.司机确认订单结束, c.ToArray)
        Dim ack As AppFrame = d.WaitFor(EnumAppUdpCmd.应答司机确认订单结束, Function(f) f.Word(0) = sn)
        Assert.Equal(callIndex, ack.Word(2))
        ' Distance and fee in hundredths, both read from the ack with GetBCDStr.
        Dim r As Long() = {CLng(GetBCDStr(ack.Content, 3, 4)), CLng(GetBCDStr(ack.Content, 3, 7))}
        ' The passenger's notice must match by call index and carry the same fee.
        Assert.NotNull(p.WaitFor(EnumAppUdpCmd.通知乘客订单结束并提示付款, Function(f) f.Word(0) = callIndex AndAlso CLng(GetBCDStr(f.Content, 3, 5)) = r(1)))
        Return r
    End Function

    <Fact>
    Public Sub PickupFinishRating_FareByDayAndNightAfterMidnightRowsWrittenAndRated()
        Dim d As NetCallApp = Driver(Drv1)
        Dim p As NetCallApp = App("13900000006", EnumAccessDeviceType.网约车安卓乘客端)
        Dim callIndex As Integer = Trip(d, p, 5)
        Track(1, Lat, Lat + 0.05)
        Dim km As Decimal = TrackKm(Lat, Lat + 0.05)
        SetNight(3, -3)
        Dim r As Long() = Finish(d, p, callIndex)
        ' The distance is truncated to hundredths.
        Assert.Equal(CLng(Int(km * 100)), r(0))
        ' Example: for a km of 5.5, the day fee is (9 + 2×2.5 + 5)×100 = 1900 and the night fee is
        ' (10 + 2.5×2.5 + 5)×100 = 2125. A hundredth either way allows for rounding.
        Dim dayFee As Long = CLng(Int((9 + 2 * (km - 3) + 5) * 100))
        Assert.InRange(r(1), dayFee - 1, dayFee + 1)
        SetNight(20, 10)
        Dim nightFee As Long = CLng(Int((10 + 2.5D * (km - 3) + 5) * 100))
        ' The same call can be finished again. That is why two TaxiRunningInfo rows are expected.
        Assert.InRange(Finish(d, p, callIndex)(1), nightFee - 1, nightFee + 1)
        Assert.Equal(2L, CLng(db.Scalar("SELECT COUNT(*) FROM TaxiRunningInfo WHERE dianZhaoID=" & callIndex & " AND zhiGeZheng='13900000006' AND terminalID='13800000001'")))
        ' The route name joins company, call index and passenger. It is written later, so the
        ' query is polled for up to 10 s, and one row is expected despite two finishes.
        Dim road As String = "SELECT COUNT(*) FROM HistoryRoadInfo WHERE roadName='NC00000001-" & callIndex & "-13900000006' AND terminalid='13800000001' AND vehicleno='陕A10001'"
        Dim limit As Date = Now.AddSeconds(10)
        While CLng(db.Scalar(road)) = 0 AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal(1L, CLng(db.Scalar(road)))

        ' Call index, rating, comment and company. Both finished rows get the rating.
        Dim c As New List(Of Byte)(ConvertShortToArray(callIndex))
        c.Add(EnumPingJiaQi.满意)
        c.AddRange(Str("很好"))
        c.AddRange(Str(Company))
        Dim sn As UShort = p.Send(EnumAppUdpCmd.用户评价, c.ToArray)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(p.WaitFor(EnumAppUdpCmd.用户评价应答, Function(f) f.Word(0) = sn).Content(2), EnumTaxiCallAckResult))
        Assert.Equal(2L, CLng(db.Scalar("SELECT COUNT(*) FROM TaxiRunningInfo WHERE dianZhaoID=" & callIndex & " AND pingJia=1")))
    End Sub

    <Fact>
    Public Sub Finish_XiAnBranchFareBands()
        Dim xian As ClassTaxiNetCallServer = NewServer(EnumUserLocationNum.西安分公司)
        Using h As New NetCallHost(xian)
            Dim d As NetCallApp = Driver(Drv2, Lng, Lat, EnumLoadOnState.反转, h)
            Dim p As NetCallApp = App("13900000005", EnumAccessDeviceType.网约车安卓乘客端, h)
            ' Trip runs on the XiAn host's apps, so the order lives only in that server.
            Dim callIndex As Integer = Trip(d, p)
            SetNight(3, -3)
            Track(2, Lat, Lat + 0.01)
            Assert.Equal(1000L, Finish(d, p, callIndex)(1))
            ' Rows from earlier Track calls stay in the table; this adds one further point.
            Track(2, Lat + 0.035)
            Assert.Equal(1100L, Finish(d, p, callIndex)(1))
            ' Changes only dayGBPrice, and the same track is expected to give 1050 instead of
            ' 1100.
            SetNight(3, -3, 1.7D)
            Assert.Equal(1050L, Finish(d, p, callIndex)(1))
            Track(2, Lat + 0.06)
            Assert.Equal(1450L, Finish(d, p, callIndex)(1))
        End Using
    End Sub
    ''' <summary>
    ''' Content is the call index, one zero byte and the company.
    ''' </summary>
    Private Shared Function PassengerCancel(ByVal p As NetCallApp, ByVal callIndex As Integer) As AppFrame
        Dim c As New List(Of Byte)(ConvertShortToArray(callIndex))
        c.Add(0)
        c.AddRange(Str(Company))
        Dim sn As UShort = p.Send(EnumAppUdpCmd.取消叫车, c.ToArray)
        Return p.WaitFor(EnumAppUdpCmd.应答取消叫车, Function(f) f.Word(0) = sn)
    End Function

    <Fact>
    Public Sub Cancels_ByStateReachTheDriversOrThePassengerWithTheCallIndex()
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim d2 As NetCallApp = Driver(Drv2)
        Dim p As NetCallApp = App("13900000004", EnumAccessDeviceType.网约车安卓乘客端)

        ' An unanswered call can be cancelled, and every notified driver is told, with the call
        ' index at Word(0).
        Dim waiting As Integer = PassengerCall(p).Word(3)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(PassengerCancel(p, waiting).Content(2), EnumTaxiCallAckResult))
        For Each d In {d1, d2}
            Assert.Equal(EnumTaxiCallAckResult.用户取消订单, CType(d.WaitFor(EnumAppUdpCmd.通知订单已取消, Function(f) f.Word(0) = waiting).Content(2), EnumTaxiCallAckResult))
        Next

        Dim grabbed As Integer = PassengerCall(p).Word(3)
        Grab(d1, grabbed)
        ' Once a driver has grabbed the call and is on the way, the cancel is refused.
        Assert.Equal(EnumTaxiCallAckResult.失败_正在接乘客途中, CType(PassengerCancel(p, grabbed).Content(2), EnumTaxiCallAckResult))

        Dim onBoard As Integer = Trip(d1, p)
        ' After pickup the cancel is accepted, and only the driver holding the order hears of it.
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(PassengerCancel(p, onBoard).Content(2), EnumTaxiCallAckResult))
        Assert.NotNull(d1.WaitFor(EnumAppUdpCmd.通知订单已取消, Function(f) f.Word(0) = onBoard AndAlso f.Content(2) = EnumTaxiCallAckResult.用户取消订单))
        Assert.Null(d2.WaitFor(EnumAppUdpCmd.通知订单已取消, Function(f) f.Word(0) = onBoard, 300))

        ' A driver's cancel of a grabbed order reaches the passenger.
        Dim byDriver As Integer = PassengerCall(p).Word(3)
        Grab(d2, byDriver)
        Dim c As New List(Of Byte)(ConvertShortToArray(byDriver))
        c.Add(0)
        Dim sn As UShort = d2.Send(EnumAppUdpCmd.司机取消叫车, c.ToArray)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(d2.WaitFor(EnumAppUdpCmd.应答司机取消叫车, Function(f) f.Word(0) = sn).Content(2), EnumTaxiCallAckResult))
        Assert.NotNull(p.WaitFor(EnumAppUdpCmd.通知订单已取消, Function(f) f.Word(0) = byDriver))
    End Sub

    <Fact>
    Public Sub OrderQuery_ByPassengerOrDriverGivesTheLatestOrderAndItsState()
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim p As NetCallApp = App("13900000003", EnumAccessDeviceType.网约车安卓乘客端)
        Dim callIndex As Integer = PassengerCall(p).Word(3)
        Grab(d1, callIndex)
        ' Each entry is the app to ask from, the tid to query and a type byte: 2 with the
        ' passenger, 1 with the driver. The last entry asks for a tid that has no order.
        For Each q In {New Object() {p, p.Tid, CByte(2)}, New Object() {d1, Drv1, CByte(1)}, New Object() {p, "13900000000", CByte(2)}}
            Dim a As NetCallApp = q(0)
            Dim c As New List(Of Byte)(Str(q(1)))
            c.AddRange(Str(Company))
            c.Add(q(2))
            Dim sn As UShort = a.Send(EnumAppUdpCmd.查询订单状态, c.ToArray)
            Dim ack As AppFrame = a.WaitFor(EnumAppUdpCmd.查询订单状态应答, Function(f) f.Word(0) = sn)
            If q(1) = "13900000000" Then
                ' An unknown tid answers with call index 0 and 错误或为空的命令 as the state.
                Assert.Equal({0, CInt(EnumAppUdpCmd.错误或为空的命令)}, {ack.Word(2), CInt(ack.Content(4))})
            Else
                ' The latest step of the order is the grab. The passenger tid follows as a string
                ' whose length is at offset 5.
                Assert.Equal({callIndex, CInt(EnumAppUdpCmd.司机抢单)}, {ack.Word(2), CInt(ack.Content(4))})
                Assert.Equal(p.Tid, GetStringFromByteArray(ack.Content, ack.Content(5), 6))
            End If
        Next
    End Sub

    <Fact>
    Public Sub Relays_TempGroupToOnlineMembers_Multimedia_DataForward_ClientAck()
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim d2 As NetCallApp = Driver(Drv2)
        Dim groupChange As Object() = Nothing, media As Object() = Nothing, trans As Object() = Nothing, clientAck As Object() = Nothing
        AddHandler server.RecTempGroupChangeEvent, Sub(s, id, name, st, man, ct, ut, tid) groupChange = {id, name, man, tid}
        AddHandler server.RecMultimediaGroup, Sub(s, pos, flag, mt, grp, aub, src) media = {flag, grp, src, pos.MyRecLatitude}
        AddHandler server.RecDataTrans, Sub(s, t, dst, data, entire, dt, ut) trans = {t, dst, data, entire}
        AddHandler server.RecClientAck, Sub(s, cmd, ackSn, aub) clientAck = {cmd, ackSn, aub.tidImei}

        ' Insert state, operator name, group id 7 and group name.
        Dim c As New List(Of Byte) From {CByte(EnumDatabaseOprState.insert)}
        c.AddRange(Str("调度员"))
        c.AddRange(ConvertInt32ToArray(7))
        c.AddRange(Str("临时组"))
        Dim sn As UShort = d1.Send(EnumAppUdpCmd.临时分组位置更新, c.ToArray)
        Assert.NotNull(d1.WaitFor(EnumAppUdpCmd.应答临时分组位置更新, Function(f) f.Word(0) = sn))
        Dim note As AppFrame = d2.WaitFor(EnumAppUdpCmd.临时分组变化通知)
        ' The group id follows the first length-prefixed string in the notice.
        Assert.Equal(7, GetInt32FromByteArray(note.Content, 2 + note.Content(1)))
        ' The member that made the change gets no notice; only other online members do.
        Assert.Null(d1.WaitFor(EnumAppUdpCmd.临时分组变化通知, Nothing, 300))
        Assert.Equal(New Object() {7, "临时组", "调度员", Drv1}, groupChange)

        c = New List(Of Byte)(Pos(Lng, 34.3, 0))
        c.Add(0)
        c.AddRange(Str("pic/1.jpg"))
        c.AddRange(Str("车队"))
        sn = d1.Send(EnumAppUdpCmd.上传多媒体信息到分组, c.ToArray)
        Dim mAck As AppFrame = d1.WaitFor(EnumAppUdpCmd.上传多媒体信息到分组应答, Function(f) f.Word(0) = sn)
        Assert.Equal("pic/1.jpg", GetStringFromByteArray(mAck.Content, mAck.Content(3), 4))
        Assert.Equal(New Object() {"pic/1.jpg", "车队", Drv1, 34.3}, media)

        c = New List(Of Byte) From {CByte(EnumDataTransType.转发给用户)}
        c.AddRange(Str(Drv2))
        c.AddRange(ConvertShortToArray(3))
        c.AddRange({1, 2, 3})
        sn = d1.Send(EnumAppUdpCmd.数据转发, c.ToArray)
        Assert.NotNull(d1.WaitFor(EnumAppUdpCmd.应答数据转发, Function(f) f.Word(0) = sn))
        ' The event hands over the parsed target and data plus the entire content. SendTransData
        ' then relays that content unchanged to d2.
        Assert.Equal(New Object() {EnumDataTransType.转发给用户, Drv2, New Byte() {1, 2, 3}, c.ToArray}, trans)
        server.SendTransData(Drv2, EnumAccessDeviceType.网约车安卓司机端, EnumClientUserType.汇联出租车, CType(trans(3), Byte()))
        Assert.Equal(c.ToArray, d2.WaitFor(EnumAppUdpCmd.转发数据转发).Content)

        ' A push confirmation for serial 4321 raises RecClientAck with d2's tid. It is polled
        ' because no reply frame comes back.
        sn = d2.Send(EnumAppUdpCmd.推送确认, ConvertShortToArray(4321))
        Dim limit As Date = Now.AddSeconds(5)
        While clientAck Is Nothing AndAlso Now < limit
            Threading.Thread.Sleep(20)
        End While
        Assert.Equal(New Object() {EnumAppUdpCmd.推送确认, CUShort(4321), Drv2}, clientAck)
    End Sub
    <Fact>
    Public Sub Pushes_ResentOnTheAppsNextPacketUntilRemoved_CmdAndCompanyHashesKeptOverARestart()
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim d2 As NetCallApp = Driver(Drv2)
        Dim p As NetCallApp = App("13900000002", EnumAccessDeviceType.网约车安卓乘客端)
        Dim callIndex As Integer = PassengerCall(p).Word(3)
        Dim push As AppFrame = d1.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车)
        ' Any packet from d1 makes the server resend its pending push under the same Sn.
        Dim sn As UShort = d1.Send(EnumAppUdpCmd.定位信息上传, Pos(Lng, Lat, 0))
        Assert.NotNull(d1.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车, Function(f) f.Sn = push.Sn))
        ' After the push is removed by serial, d1's next packet is answered but the push no longer
        ' comes back.
        server.RemoveCmdBySerialNo(Drv1, push.Sn)
        sn = d1.Send(EnumAppUdpCmd.定位信息上传, Pos(Lng, Lat, 0))
        Assert.NotNull(d1.WaitFor(EnumAppUdpCmd.应答定位信息上传, Function(f) f.Word(0) = sn))
        Assert.Null(d1.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车, Nothing, 300))
        Dim push2 As AppFrame = d2.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车)
        Dim waiting As Integer = PassengerCall(p).Word(3)

        ' Saves pending pushes and company state, so a new server can read them back as after a
        ' restart.
        server.SaveCmdHash()
        server.SaveCompanyHash()
        Dim restarted As ClassTaxiNetCallServer = NewServer(EnumUserLocationNum.普通用户)
        restarted.ReadCmdHash()
        restarted.ReadCompanyHash()
        Using h As New NetCallHost(restarted)
            Dim d2b As NetCallApp = App(Drv2, EnumAccessDeviceType.网约车安卓司机端, h)
            ' The new socket has the same tid, and its first packet brings back push2 with its
            ' original Sn and content.
            d2b.Send(EnumAppUdpCmd.定位信息上传, Pos(Lng, Lat, 0))
            Assert.Equal(push2.Content, d2b.WaitFor(EnumAppUdpCmd.通知司机有乘客叫车, Function(f) f.Sn = push2.Sn).Content)
            Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(Grab(d2b, callIndex).Content(2), EnumTaxiCallAckResult))
            Dim pb As NetCallApp = App(p.Tid, EnumAccessDeviceType.网约车安卓乘客端, h)
            ' The restored index counter keeps issuing numbers above the old ones.
            Assert.True(PassengerCall(pb).Word(3) > waiting)
            ' Backdating callDate 90 s makes the old unanswered call time out, and the passenger
            ' on the new socket is told.
            restarted.companyManager.GetAndroidUdpComany(Company).GetCallHash(CUShort(waiting)).callDate = Now.AddSeconds(-90)
            Assert.NotNull(pb.WaitFor(EnumAppUdpCmd.应答乘客呼叫出租车, Function(f) f.Word(3) = waiting AndAlso f.Content(2) = EnumTaxiCallAckResult.超时无应答, 15000))
        End Using
    End Sub

    <Fact>
    Public Sub Timeout_UnansweredOrderOver80sTellsThePassenger_GrabbedAndFinishedOrdersStay()
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim p As NetCallApp = App("13900000001", EnumAccessDeviceType.网约车安卓乘客端)
        ' The same company object is read before and after the sweep.
        Dim firm As ClassAndroidUdpCompany = server.companyManager.GetAndroidUdpComany(Company)
        Dim finished As Integer = Trip(d1, p)
        Finish(d1, p, finished)
        Dim grabbed As Integer = PassengerCall(p).Word(3)
        Grab(d1, grabbed)
        Dim unanswered As Integer = PassengerCall(p).Word(3)
        For Each i In {finished, grabbed, unanswered}
            ' All three orders are backdated past 80 s, but only the unanswered one should time
            ' out.
            firm.GetCallHash(CUShort(i)).callDate = Now.AddSeconds(-90)
        Next
        Dim told As AppFrame = p.WaitFor(EnumAppUdpCmd.应答乘客呼叫出租车, Function(f) f.Word(3) = unanswered AndAlso f.Content(2) = EnumTaxiCallAckResult.超时无应答, 15000)
        Assert.NotNull(told)
        Dim limit As Date = Now.AddSeconds(15)
        ' Removal from the hash may lag behind the notice, so it is polled.
        While firm.GetCallHash(CUShort(unanswered)) IsNot Nothing AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        Assert.Null(firm.GetCallHash(CUShort(unanswered)))
        Assert.NotNull(firm.GetCallHash(CUShort(grabbed)))
        Assert.NotNull(firm.GetCallHash(CUShort(finished)))
    End Sub
    <Fact>
    Public Sub Grab_AMapDown_TheAckOrderIsStillRaisedWithoutAnAddress()
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        ' The port is freed after its number is read, so AMap requests hit a port with no
        ' listener.
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & CType(closed.LocalEndpoint, Net.IPEndPoint).Port)
        closed.Stop()
        Dim addr As String = Nothing
        AddHandler server.RecDriverAckOrder, Sub(s, pos, ci, result, vno, auccm, dt, driverAddr, di, ti) addr = driverAddr
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim p As NetCallApp = App("13900000010", EnumAccessDeviceType.网约车安卓乘客端)
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(Grab(d1, PassengerCall(p).Word(3)).Content(2), EnumTaxiCallAckResult))
        ' The address lookup waits about ten seconds before failing, so the test allows 20 s for
        ' the event.
        Dim limit As Date = Now.AddSeconds(20)
        While addr Is Nothing AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        ' The event still comes, with an empty address.
        Assert.Equal("", addr)
    End Sub

    <Fact>
    Public Sub Grab_WhereAMapFindsNoRoad_TheAckOrderCarriesTheAddressAlone()
        Dim addr As String = Nothing
        AddHandler server.RecDriverAckOrder, Sub(s, pos, ci, result, vno, auccm, dt, driverAddr, di, ti) addr = driverAddr
        Dim d1 As NetCallApp = Driver(Drv1)
        Dim p As NetCallApp = App("13900000011", EnumAccessDeviceType.网约车安卓乘客端)
        ' At this point AMapStub returns no roads. The address then holds the place name with no
        ' road part appended.
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, CType(Grab(d1, PassengerCall(p).Word(3), 108.99, 34.24).Content(2), EnumTaxiCallAckResult))
        Dim limit As Date = Now.AddSeconds(15)
        While addr Is Nothing AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains("大雁塔", addr)
        Assert.DoesNotContain("路", addr)
    End Sub
End Class
