Imports System.Data.SqlClient
Imports WindowsControlLibrary.Voice

''' <summary>The net-call unit's managers: zones and car-pool, driver-ack rows, the ack wait, voice-call records, company lines.</summary>
Public Class NetCallRecordsTests
    Implements IClassFixture(Of NetCallFixture)
    Private Const Company As String = "NC00000001"
    Private ReadOnly db As NetCallFixture
    Private ReadOnly dbStr As String
    Private ReadOnly day0 As New Date(2026, 1, 5)

    ''' <summary>
    ''' xUnit builds one NetCallFixture and shares it with every test in this class, so rows a test
    ''' adds to TaxiDriverAckInfoTmp are deleted before it ends; otherwise
    ''' GetListFromTmp(...).Single in another test would meet extra rows.
    ''' </summary>
    Public Sub New(ByVal fixture As NetCallFixture)
        db = fixture
        dbStr = fixture.Sql.ConnectionString
    End Sub

    ''' <summary>
    ''' Builds a position message with only terminal ID, longitude and latitude set, which is all
    ''' BatchZoneJudge is given in these tests.
    ''' </summary>
    Private Shared Function At(ByVal tid As String, ByVal lng As Double, ByVal lat As Double) As ClassSendMsg
        Return New ClassSendMsg With {.MyTerminalID = tid, .MyRecLongtitude = lng, .MyRecLatitude = lat}
    End Function

    <Fact>
    Public Sub Zones_InAndOut_CarPoolJoinMoveCountLeave_KeptOverARestart()
        Dim ztm As New ClassZonesTerminalsManager
        ztm.InitZones(dbStr, Company)
        ' T1's point falls inside zone 1 and T2's point lies outside every zone, so
        ' IsTerminalInZones reports 1 and -1 below.
        ztm.BatchZoneJudge(At("T1", 108.96, 34.285))
        ztm.BatchZoneJudge(At("T2", 109.5, 34.6))
        Assert.Equal(1, ztm.IsTerminalInZones("T1"))
        Assert.Equal(-1, ztm.IsTerminalInZones("T2"))
        Dim sb As New Text.StringBuilder
        ' Joining the car-pool succeeds for T1 but is refused for T2 with 失败_终端不在任意区域内, because T2
        ' was judged to be outside all zones.
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, ztm.BatchPinCheRequest("T1", EnumTaxiPinCheRequestCmd.上车拼车, 108.96D, 34.285D, sb))
        Assert.Equal(EnumTaxiCallAckResult.失败_终端不在任意区域内, ztm.BatchPinCheRequest("T2", EnumTaxiPinCheRequestCmd.上车拼车, 109.5D, 34.6D, sb))

        ' A new position moves T1 to zone 2, and zone 1's vehicle list no longer holds it.
        ztm.BatchZoneJudge(At("T1", 108.945, 34.247))
        Assert.Equal(2, ztm.IsTerminalInZones("T1"))
        Assert.DoesNotContain("T1", ztm.GetZoneVehiclesByZoneIndex(1))
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, ztm.BatchPinCheRequest("T1", EnumTaxiPinCheRequestCmd.上车拼车, 108.945D, 34.247D, sb))
        ' After T1 rejoins from zone 2, the standby car-pool list for zone 2 holds only T1 and
        ' zone 1's list is empty.
        Assert.Equal({"T1"}, ztm.GetPinCheVehiclesByZoneIndexOnlyStandby(2).ToArray)
        Assert.Empty(ztm.GetPinCheVehiclesByZoneIndexOnlyStandby(1))
        Assert.Equal({"T1"}, ztm.GetPinCheVehicles.ToArray)

        ' With a count of 2 recorded for T1, the leave request returns 未知_失败, so T1 stays in the
        ' pool; that is why the restarted manager still counts 1.
        ztm.BatchPinCheCount("T1", 2, 108.945D, 34.247D)
        Assert.Equal(EnumTaxiCallAckResult.未知_失败, ztm.BatchPinCheRequest("T1", EnumTaxiPinCheRequestCmd.下车退出拼车, 108.945D, 34.247D, sb))
        ' The pool is saved here, then a fresh manager is built from an open connection and
        ' company index 11, and ReadPinCheHash is called after InitZones.
        ztm.SavePinCheHash()
        Dim restarted As New ClassZonesTerminalsManager
        Using c As New SqlConnection(dbStr)
            c.Open()
            restarted.InitZones(c, 11)
        End Using
        restarted.ReadPinCheHash()
        Assert.Equal(1, restarted.GetPinCheCount)
        ' The restarted manager is given T1's position before the leave request, which then
        ' succeeds and brings the pool count to 0.
        restarted.BatchZoneJudge(At("T1", 108.96, 34.285))
        Assert.Equal(EnumTaxiCallAckResult.已应答_成功确认, restarted.BatchPinCheRequest("T1", EnumTaxiPinCheRequestCmd.下车退出拼车, 108.96D, 34.285D, sb))
        Assert.Equal(0, restarted.GetPinCheCount)
    End Sub

    <Fact>
    Public Sub DriverAckRows_InsertQueriesAndTmpListDelete()
        Dim m As New ClassTaxiDriverAckInfoManager
        ' Insert returns 1 for the single row written.
        Assert.Equal(1, m.Insert(dbStr, New ClassTaxiDriverAckInfo With {.ackTid = "13800000002", .ackVno = "陕A10002", .ackDriverPhone = "13800000002", .callId = 31,
            .companyID = Company, .callPhoneNum = "13911110009", .callSrc = EnumAccessDeviceType.网约车安卓乘客端, .ackLng = 108.9, .ackLat = 34.2}))
        Dim latest As ClassTaxiDriverAckInfo = m.GetAckInfoLastestByCallPhone(dbStr, "13911110009")
        Assert.Equal("陕A10002 31 108.9", latest.ackVno & " " & latest.callId & " " & latest.ackLng)
        ' Phone 13911110001 only has fixture rows, and the latest of them has callId 14.
        Assert.Equal(14, m.GetAckInfoLastestByCallPhone(dbStr, "13911110001").callId)
        Assert.Equal(1, m.GetAckInfoByCallIDCallPhone(dbStr, 31, "13911110009").Count)
        Assert.Equal({11, 12}, m.GetListByTidDate(dbStr, "13800000001", day0, day0.AddDays(1)).Select(Function(a) CInt(a.callId)).ToArray)
        ' Filtering by call source keeps call 11 only; 所有 returns both 11 and 12.
        Assert.Equal({11}, m.GetAckInfoByCsnDateCallType(dbStr, day0, day0.AddDays(1), 11, EnumAccessDeviceType.网约车安卓乘客端).Select(Function(a) CInt(a.callId)).ToArray)
        Assert.Equal({11, 12}, m.GetAckInfoByCsnDateCallType(dbStr, day0, day0.AddDays(1), 11, EnumAccessDeviceType.所有).Select(Function(a) CInt(a.callId)).ToArray)
        ' The same query is rerun under en-GB so the result is shown not to depend on the thread's
        ' date format; Finally restores the culture for later tests on this thread.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal({11, 12}, m.GetAckInfoByCsnDateCallType(dbStr, day0, day0.AddDays(1), 11, EnumAccessDeviceType.所有).Select(Function(a) CInt(a.callId)).ToArray)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        ' oprState 1 is read back as EnumDatabaseOprState.insert.
        db.Exec("INSERT INTO TaxiDriverAckInfoTmp (ackTid, ackVno, callId, companyID, callPhoneNum, oprState) VALUES ('13800000001', N'陕A10001', 41, @p0, '13911110041', 1)", Company)
        Dim tmp As ClassTaxiDriverAckInfo = m.GetListFromTmp(dbStr).Single
        Assert.Equal(EnumDatabaseOprState.insert, tmp.oprState)
        ' The phone is passed with spaces around it and still deletes the one row of call 41.
        Assert.Equal(1, m.DeleteFromTableTmpByCallID(dbStr, 41, " 13911110041 "))
        Assert.Empty(m.GetListFromTmp(dbStr))
    End Sub

    <Fact>
    Public Sub DriverAckCounts_HourlyAndDailyPerSourceIncludeTheCentresBelow()
        Dim m As New ClassTaxiDriverAckInfoManager
        ' The 10:00–12:00 range yields two hourly buckets with 2 and 1 calls, each split by
        ' source, and the tag "t" is copied onto every bucket.
        Dim hours = m.GetAckInfoCountByCsnDateCallTypeHour(dbStr, day0.AddHours(10), day0.AddHours(12), 11, "t")
        Assert.Equal({2, 1}, hours.Select(Function(h) h.totalReport.callCount).ToArray)
        Dim tenOClock = hours(0).details
        Assert.Equal(1, tenOClock.Single(Function(d) d.callSrc = EnumAccessDeviceType.网约车安卓乘客端).callCount)
        Assert.Equal(1, tenOClock.Single(Function(d) d.callSrc = EnumAccessDeviceType.微信).callCount)
        Assert.Equal("t", hours(1).tag)
        ' Over two days the daily totals are 3 and 1; for centre 13 both days are still returned,
        ' each with a count of 0.
        Dim days = m.GetAckInfoCountByCsnDateCallType(dbStr, day0, day0.AddDays(2), 11, Nothing)
        Assert.Equal({3, 1}, days.Select(Function(d) d.totalReport.callCount).ToArray)
        Assert.Equal({0, 0}, m.GetAckInfoCountByCsnDateCallType(dbStr, day0, day0.AddDays(2), 13, Nothing).Select(Function(d) d.totalReport.callCount).ToArray)
    End Sub

    <Fact>
    Public Sub DriverAckPayReports_ByVnoAndPayStatus()
        Dim m As New ClassTaxiDriverAckInfoManager
        ' Plates are passed as one comma-separated string, and one report per plate comes back in
        ' that order; for 陕A10001 the allStatus total of 35.5 equals notPay 20.5 plus payed 15.
        Dim all = m.GetReportByVnosPayStatus(dbStr, "陕A10001,陕A10004", day0, day0.AddDays(1), EnumPayStatus.所有状态)
        Assert.Equal({"陕A10001", "陕A10004"}, all.Select(Function(r) r.vno).ToArray)
        Assert.Equal({35.5D, 20.5D, 15D}, {all(0).allStatus.totalFei, all(0).notPay.totalFei, all(0).payed.totalFei})
        Assert.Equal(30D, all(1).tradeReviewing.totalFei)
        ' With 未结款 as the filter, allStatus for 陕A10001 holds only the unpaid 20.5.
        Dim notPaid = m.GetReportByVnosPayStatus(dbStr, "陕A10001", day0, day0.AddDays(1), EnumPayStatus.未结款)
        Assert.Equal(20.5D, notPaid.Single.allStatus.totalFei)
        Dim app = m.GetListByAckVnoForApp(dbStr, "陕A10001")
        Assert.Equal({"钟楼 大雁塔 20.5", "西安火车站 钟楼 15"}, app.OrderBy(Function(a) a.callId).Select(Function(a) a.depAddr & " " & a.destAddr & " " & CDbl(a.fei)).ToArray)
        Assert.Equal({11}, m.GetListByAckVnoForVoice(dbStr, "陕A10001").Select(Function(a) CInt(a.callId)).ToArray)
    End Sub

    <Fact>
    Public Sub AckWait_GetResultReturnsTheTmpRowOfItsCallOnceInserted()
        Using c As New SqlConnection(dbStr)
            c.Open()
            ' GetResult blocks until the tmp table holds a row for the call it waits on; the
            ' thread inserts call 52 first, so the waiter must match callId 51 and its phone
            ' rather than take the first row that appears.
            Dim waiter As New ClassTaxiDriverAckTmpInterfaceManager(c, dbStr, False)
            Dim t As New Threading.Thread(Sub()
                                              Threading.Thread.Sleep(1500)
                                              db.Exec("INSERT INTO TaxiDriverAckInfoTmp (ackTid, ackVno, callId, companyID, callPhoneNum) VALUES ('13800000002', N'陕A10002', 52, @p0, '13911110052')", Company)
                                              db.Exec("INSERT INTO TaxiDriverAckInfoTmp (ackTid, ackVno, callId, companyID, callPhoneNum) VALUES ('13800000001', N'陕A10001', 51, @p0, '13911110051')", Company)
                                          End Sub)
            t.Start()
            Dim r As ClassTaxiDriverAckInfo = waiter.GetResult(51, "13911110051")
            Assert.True(r.success)
            Assert.Equal("陕A10001 13800000001", r.ackVno & " " & r.ackTid)
            ' The inserted tmp rows are removed so the shared fixture's tmp table is empty for
            ' other tests.
            db.Exec("DELETE FROM TaxiDriverAckInfoTmp")
        End Using
    End Sub

    <Fact>
    Public Sub VoiceCallRecords_ByDateVnoPhoneTidAndCompany()
        Dim m As New ClassTaxiVoiceCallRecordManger
        Dim st As Date = day0, et As Date = day0.AddDays(1)
        ' The same string is handed to both tid-based queries.
        Dim sqlCmd As String = ""
        Assert.Equal({11}, m.GetRecordListByDate(dbStr, st, et, 11).Select(Function(r) CInt(r.callId)).ToArray)
        ' Only the plate fragment "A10004" is given, and it finds exactly one record under centre
        ' 12.
        Dim byVno = m.GetRecordListByDateAckDriverVno(dbStr, st, et, 12, "A10004").Single
        Assert.Equal("13911110003 西安北站 3", byVno.callPhone & " " & byVno.ackAddr & " " & byVno.callChannel)
        Assert.Equal({11}, m.GetRecordListByDateCallPhone(dbStr, st, et, 11, "13911110001").Select(Function(r) CInt(r.callId)).ToArray)
        ' Phone 13911110003 has a record under centre 12 (seen above) but none under centre 11, so
        ' the centre filter applies.
        Assert.Empty(m.GetRecordListByDateCallPhone(dbStr, st, et, 11, "13911110003"))
        Assert.Equal({13}, m.GetRecordListByDateByTid(dbStr, st, et, 12, "13800000004", sqlCmd).Select(Function(r) CInt(r.callId)).ToArray)
        Assert.Equal({11}, m.GetRecordListByDateAckDriverTidList(dbStr, st, et, 11, "13800000001,13800000004", sqlCmd, False).Select(Function(r) CInt(r.callId)).ToArray)
        ' The company-wide query spans centres and returns call 13 before call 11.
        Assert.Equal({13, 11}, m.GetCallListByCompanyidTidlist(dbStr, st, et, Company, "13800000001,13800000004").Select(Function(r) CInt(r.callId)).ToArray)
    End Sub

    <Fact>
    Public Sub CompanyInfo_FromStrOfToStringGivesItBack_ShortLineIsRefused()
        Dim ci As New ClassTaxiCompanyInfo With {.addr = "西安", .companyID = Company, .companyName = "网约出租", .contactMan = "王", .contactManPhone = "1",
            .fei = 2.5, .isEnable = True, .servicePhone = "029", .servicePhone2 = "", .shortName = "网约", .isSendSms = True,
            .beginDate = New Date(2026, 1, 1, 8, 0, 0), .endDate = New Date(2026, 12, 31), .createDate = New Date(2025, 5, 5), .updateDate = New Date(2026, 2, 2)}
        Dim back As New ClassTaxiCompanyInfo
        ' FromStr accepts ToString's output, and the round trip reproduces the same string,
        ' including beginDate's 08:00 time.
        Assert.True(back.FromStr(ci.ToString))
        Assert.Equal(ci.ToString, back.ToString)
        Assert.Equal(New Date(2026, 1, 1, 8, 0, 0), back.beginDate)
        ' None of the field values here contains a comma, so splitting on commas yields whole
        ' fields; a line cut to the first 14 of them is refused by FromStr.
        Dim fourteen As String = String.Join(",", ci.ToString.Split(","c).Take(14))
        Assert.False(New ClassTaxiCompanyInfo().FromStr(fourteen))
    End Sub
End Class
