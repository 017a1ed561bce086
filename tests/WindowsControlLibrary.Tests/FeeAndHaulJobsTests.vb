Imports WindowsControlLibrary.ZenriRen

''' <summary>
''' Shares one database process across every fact of FeeAndHaulJobsTests through xUnit's class
''' fixture, so rows written by one test stay visible to the others; each test therefore uses its
''' own terminal ids, centres and call ids.
''' </summary>
Public Class FeeAndHaulJobsFixture
    Implements IDisposable
    ''' <summary>
    ''' The connection string of this process is the first argument to most manager methods below,
    ''' and a later argument in the WeChat and work-day managers.
    ''' </summary>
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/feejobs.sql")

    ''' <summary>
    ''' Runs once after the last fact of the class and ends the database process.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

Public Class FeeAndHaulJobsTests
    Implements IClassFixture(Of FeeAndHaulJobsFixture)
    ''' <summary>
    ''' Every manager call in this class goes to the same shared database through this string.
    ''' </summary>
    Private ReadOnly cs As String

    Public Sub New(ByVal fixture As FeeAndHaulJobsFixture)
        cs = fixture.Sql.ConnectionString
    End Sub

    ''' <summary>
    ''' Sorting makes the comparisons independent of the row order each query returns.
    ''' </summary>
    Private Shared Function Tids(ByVal list As IEnumerable(Of ClassTaxiFei)) As String()
        Return list.Select(Function(x) x.tid).OrderBy(Function(x) x).ToArray
    End Function

    <Fact>
    Public Sub FeeAccounts_InsertUpdateAndListByCentreTidsCompanyAndUser()
        Dim m As New ClassTaxiFeiManager
        ' All four accounts go into company C1 with balance 100.5; only T1 is changed afterwards.
        For Each tid In {"T1", "T2", "T8", "T9"}
            Assert.Equal(1, m.Insert(cs, New ClassTaxiFei With {.tid = tid, .companyId = "C1", .yuE = 100.5D, .operateUser = "admin", .oprIp = "10.0.0.1"}))
        Next
        ' Update rewrites company, balance, user and IP, so T1 drops out of the company C1 list
        ' checked below.
        Assert.Equal(1, m.Update(cs, New ClassTaxiFei With {.tid = "T1", .companyId = "C2", .yuE = 80D, .operateUser = "op1", .oprIp = "10.0.0.2"}))
        ' After this T1 reads back an ack count of 5, while T2, never touched, stays at 0.
        Assert.Equal(1, m.UpdateAckCount(cs, 5, "T1"))
        ' The plate 浙A001 is never written by this test, so GetClassByTid joins the account to
        ' vehicle data already in the database.
        Dim t1 = m.GetClassByTid(cs, "T1")
        Assert.Equal({"C2", "op1", "10.0.0.2", "浙A001"}, {t1.companyId, t1.operateUser, t1.oprIp, t1.vno})
        Assert.Equal({80D, 5D}, {t1.yuE, CDec(t1.ackCount)})
        ' The operation date is never set by the test, yet reads back within five minutes of now.
        Assert.InRange(t1.oprDate, Now.AddMinutes(-5), Now.AddMinutes(5))
        Assert.Equal(0, m.GetClassByTid(cs, "T2").ackCount)
        ' A terminal with no vehicle is not found.
        Assert.Null(m.GetClassByTid(cs, "T8"))

        ' An empty tid list means every account of centre 1: T3 is expected without being inserted
        ' here, T8 is absent because it has no vehicle, and T9 belongs to another centre.
        Assert.Equal({"T1", "T2", "T3"}, Tids(m.GetListByCentersnTid(cs, 1, "")))
        ' The list is comma separated, and the blank after the comma is tolerated.
        Assert.Equal({"T1", "T3"}, Tids(m.GetListByCentersnTid(cs, 1, "T1, T3")))
        ' A tid from another centre gives an empty list, not Nothing.
        Assert.Empty(m.GetListByCentersnTid(cs, 1, "T9"))
        ' GetListByFlag selects by centre number, and T9 is the only account found under centre 2.
        Assert.Equal({"T9"}, Tids(m.GetListByFlag(cs, 2)))
        ' T1 left company C1 through the update and T8 has no vehicle, which leaves T2, T3 and T9.
        Assert.Equal({"T2", "T3", "T9"}, Tids(m.GetListByCompanyId(cs, "C1")))
        ' The result equals the centre 1 list although T2 still carries operateUser admin, so the
        ' user is not matched against that column.
        Assert.Equal({"T1", "T2", "T3"}, Tids(m.GetListByUserName(cs, "op1")))
        Assert.Empty(m.GetListByUserName(cs, "nobody"))
    End Sub

    ''' <summary>
    ''' Only tid, company, fee type and call id vary; balance 90, fee 2.5 and the caller phone stay
    ''' fixed, so lookups by call id and phone tell records apart by call id and tid.
    ''' </summary>
    Private Shared Function NewRecord(ByVal tid As String, ByVal company As String, ByVal ft As EnumTaxiFeiType, ByVal callId As Integer) As ClassTaxiFeiRecord
        Return New ClassTaxiFeiRecord With {.tid = tid, .companyId = company, .yuE = 90, .operateUser = "op", .oprIp = "10.0.0.3",
            .fei = 2.5D, .feiType = ft, .addr = "文三路", .callID = callId, .callPhone = "13800000000"}
    End Function

    <Fact>
    Public Sub FeeRecords_InsertFindAndFilterByTypeTerminalsAndDates()
        Dim m As New ClassTaxiFeiRecordManager
        ' T4 gets one 人工 and one Call台 record and T5 one Call台 record, so the type and terminal
        ' filters each leave a different subset.
        Assert.Equal(1, m.Insert(cs, NewRecord("T4", "C1", EnumTaxiFeiType.人工, 11)))
        Assert.Equal(1, m.Insert(cs, NewRecord("T4", "C1", EnumTaxiFeiType.Call台, 12)))
        Assert.Equal(1, m.Insert(cs, NewRecord("T5", "C1", EnumTaxiFeiType.Call台, 13)))
        ' Company, call id, phone and tid must all match for a record to be found.
        Dim r = m.GetClassByID(cs, "C1", 12, "13800000000", "T4")
        Assert.Equal({"T4", "C1", "文三路", "op"}, {r.tid, r.companyId, r.addr, r.operateUser})
        Assert.Equal(EnumTaxiFeiType.Call台, r.feiType)
        Assert.Equal({2.5D, 90D}, {r.fei, CDec(r.yuE)})
        ' A new record starts unpaid on both the driver and the passenger side.
        Assert.Equal({EnumPayStatus.未结款, EnumPayStatus.未结款}, {r.driverPayStatus, r.passengerPayStatus})
        ' GetClassByFlag finds the same record by the id the database assigned.
        Assert.Equal(12, m.GetClassByFlag(cs, r.id).callID)
        ' Call 12 belongs to T4, so the same key with T5 finds nothing.
        Assert.Null(m.GetClassByID(cs, "C1", 12, "13800000000", "T5"))

        ' One hour either side of now takes in the records just inserted and leaves out older
        ' ones.
        Dim st = Now.AddHours(-1), et = Now.AddHours(1)
        ' Each call queries centre 3 and returns the call ids sorted, so the assertions compare
        ' sets.
        Dim calls = Function(ft As EnumTaxiFeiType, tidList As String, a As Date, b As Date) m.GetListByCentersnDateType(cs, 3, a, b, ft, tidList).Select(Function(x) x.callID).OrderBy(Function(x) x).ToArray
        ' The all type applies no type filter; 人工 and Call台 each keep only their own records.
        Assert.Equal({11, 12, 13}, calls(EnumTaxiFeiType.all, "", st, et))
        Assert.Equal({11}, calls(EnumTaxiFeiType.人工, "", st, et))
        Assert.Equal({12, 13}, calls(EnumTaxiFeiType.Call台, "", st, et))
        ' A tid list narrows the result to T5's single record.
        Assert.Equal({13}, calls(EnumTaxiFeiType.all, "T5", st, et))
        ' A 2020 window returns only call id 1, an older centre 3 record not inserted by this
        ' test.
        Assert.Equal({1}, calls(EnumTaxiFeiType.all, "", #1/1/2020#, #12/31/2020#))
        ' The plate is filled in from vehicle data, as in the fee account lookup.
        Assert.Equal("浙A004", m.GetListByCentersnDateType(cs, 3, st, et, EnumTaxiFeiType.人工, "").Single.vno)
        Assert.Empty(m.GetListByCentersnDateType(cs, 1, st, et, EnumTaxiFeiType.all, ""))

        ' Neither the centre nor the user name lookup takes a date, so the older call 1 appears
        ' beside the three new ones.
        Assert.Equal({1, 11, 12, 13}, m.GetListByFlag(cs, 3).Select(Function(x) x.callID).OrderBy(Function(x) x).ToArray)
        Assert.Equal({1, 11, 12, 13}, m.GetListByUserName(cs, "op3").Select(Function(x) x.callID).OrderBy(Function(x) x).ToArray)
    End Sub

    <Fact>
    Public Sub CallDeskTotals_GiveEachTerminalWithCallDeskRecordsItsCount()
        Dim m As New ClassTaxiFeiRecordManager
        ' T6 gets three Call台 records and one 人工 record, and T7 a single Call台 record.
        For i As Integer = 1 To 3
            m.Insert(cs, NewRecord("T6", "C1", EnumTaxiFeiType.Call台, 20 + i))
        Next
        m.Insert(cs, NewRecord("T6", "C1", EnumTaxiFeiType.人工, 24))
        m.Insert(cs, NewRecord("T7", "C1", EnumTaxiFeiType.Call台, 25))
        ' Only Call台 records are counted, per terminal, with the count returned in ackCount: T6
        ' gives 3 because its 人工 record is left out.
        Dim totals = m.GetCallTotalByCentersnDateType(cs, 4, Now.AddHours(-1), Now.AddHours(1))
        Assert.Equal({"T6:3", "T7:1"}, totals.Select(Function(x) x.tid & ":" & x.ackCount).OrderBy(Function(x) x).ToArray)
        ' Nothing in centre 4 falls in 2020, so no totals come back.
        Assert.Empty(m.GetCallTotalByCentersnDateType(cs, 4, #1/1/2020#, #12/31/2020#))
    End Sub

    <Fact>
    Public Sub Settlement_PassengerOnlyFromUnpaidToPaid_DriverOneStepAtATime()
        Dim m As New ClassTaxiFeiRecordManager
        ' Call 101 is used for single-record transitions; 102 and 103 are used for the batch
        ' overloads.
        For Each callId In {101, 102, 103}
            m.Insert(cs, NewRecord("T12", "C1", EnumTaxiFeiType.Call台, callId))
        Next
        Dim phone As String = "13800000000"
        Dim get101 = Function() m.GetClassByID(cs, "C1", 101, phone, "T12")
        ' The passenger side moves only from 未结款 straight to 已结款; asking for 审核中 is refused with
        ' -1 and changes nothing.
        Assert.Equal(-1, m.UpdatePassengerPayStatus(cs, "C1", 101, phone, EnumPayStatus.审核中, "T12"))
        Assert.Equal(1, m.UpdatePassengerPayStatus(cs, "C1", 101, phone, EnumPayStatus.已结款, "T12"))
        ' Once paid, the same request is refused, so the single-record update reports -1 rather
        ' than 0 for a status already reached.
        Assert.Equal(-1, m.UpdatePassengerPayStatus(cs, "C1", 101, phone, EnumPayStatus.已结款, "T12"))
        Assert.Equal(EnumPayStatus.已结款, get101().passengerPayStatus)
        ' An unknown call id also gives -1.
        Assert.Equal(-1, m.UpdatePassengerPayStatus(cs, "C1", 999, phone, EnumPayStatus.已结款, "T12"))

        ' The driver side has to pass through 审核中 first, so jumping from 未结款 to 已审核 is refused.
        Assert.Equal(-1, m.UpdateDriverPayStatus(cs, "C1", 101, phone, EnumPayStatus.已审核, "T12"))
        ' Each step moves exactly one record, and the new status reads back before the next step.
        For Each ps In {EnumPayStatus.审核中, EnumPayStatus.已审核, EnumPayStatus.已结款}
            Assert.Equal(1, m.UpdateDriverPayStatus(cs, "C1", 101, phone, ps, "T12"))
            Assert.Equal(ps, get101().driverPayStatus)
        Next
        ' Going back to unpaid after 已结款 is refused.
        Assert.Equal(-1, m.UpdateDriverPayStatus(cs, "C1", 101, phone, EnumPayStatus.未结款, "T12"))

        Dim ids As New List(Of Integer) From {m.GetClassByID(cs, "C1", 102, phone, "T12").id, m.GetClassByID(cs, "C1", 103, phone, "T12").id}
        ' The list overloads return the number of rows changed, 2 here.
        Assert.Equal(2, m.UpdatePassengerPayStatus(cs, ids, EnumPayStatus.已结款))
        Assert.All(ids, Sub(id) Assert.Equal(EnumPayStatus.已结款, m.GetClassByFlag(cs, id).passengerPayStatus))
        Assert.Equal(2, m.UpdateDriverPayStatus(cs, ids, EnumPayStatus.审核中))
        ' Repeating the same driver status changes nothing and returns 0, unlike the single-record
        ' overload, which returns -1.
        Assert.Equal(0, m.UpdateDriverPayStatus(cs, ids, EnumPayStatus.审核中))
        ' An empty id list returns -1 without touching any row.
        Assert.Equal(-1, m.UpdateDriverPayStatus(cs, New List(Of Integer), EnumPayStatus.审核中))
        Assert.All(ids, Sub(id) Assert.Equal(EnumPayStatus.审核中, m.GetClassByFlag(cs, id).driverPayStatus))
    End Sub

    <Fact>
    Public Sub FeeReport_CountsEachVehiclesRecordsWithBalanceAndCompanyFee()
        Dim fm As New ClassTaxiFeiManager
        ' Both accounts are in company C3, with balances 40 and 60; the report reads yuE from
        ' these accounts, not from the 90 stored on each record.
        fm.Insert(cs, New ClassTaxiFei With {.tid = "T10", .companyId = "C3", .yuE = 40D, .operateUser = "a", .oprIp = "x"})
        fm.Insert(cs, New ClassTaxiFei With {.tid = "T11", .companyId = "C3", .yuE = 60D, .operateUser = "a", .oprIp = "x"})
        Dim rm As New ClassTaxiFeiRecordManager
        rm.Insert(cs, NewRecord("T11", "C3", EnumTaxiFeiType.Call台, 31))
        rm.Insert(cs, NewRecord("T10", "C3", EnumTaxiFeiType.Call台, 32))
        rm.Insert(cs, NewRecord("T11", "C3", EnumTaxiFeiType.人工, 33))
        ' This T10 record belongs to company C1 and must be left out of the C3 report.
        rm.Insert(cs, NewRecord("T10", "C1", EnumTaxiFeiType.Call台, 34))
        Dim rep As New ClassTaxiFeiRecordReportManager
        ' The tid list names T11 first, yet the rows come back with T10 first.
        Dim rows = rep.GetList(cs, "T11,T10", "C3", Now.AddHours(-1), Now.AddHours(1))
        Assert.Equal({"浙B010 T10", "浙B011 T11"}, rows.Select(Function(x) x.vehicleNo & " " & x.terminalID).ToArray)
        ' T10 counts 1 record because its C1 record is excluded, and T11 counts 2 because both fee
        ' types count; fei is 1.5 although each record stores 2.5, and totalFei = ackCount × fei,
        ' so 1 × 1.5 = 1.5 and 2 × 1.5 = 3.
        Assert.Equal({1D, 1.5D, 1.5D, 40D}, {rows(0).ackCount, rows(0).fei, rows(0).totalFei, rows(0).yuE})
        Assert.Equal({2D, 1.5D, 3D, 60D}, {rows(1).ackCount, rows(1).fei, rows(1).totalFei, rows(1).yuE})
        ' A single tid gives a single row.
        Assert.Equal({"T11"}, rep.GetList(cs, "T11", "C3", Now.AddHours(-1), Now.AddHours(1)).Select(Function(x) x.terminalID).ToArray)
        Assert.Empty(rep.GetList(cs, "T10,T11", "C3", #1/1/2020#, #12/31/2020#))
    End Sub

    <Fact>
    Public Sub HaulTrips_InsertReturnsTheSnAndDetailsComeBackWithTheirTrip()
        Dim m As New ClassTransLogManager
        Dim load As New Date(2024, 3, 1, 8, 0, 0), unload As New Date(2024, 3, 1, 9, 30, 0)
        Dim trip As New ClassTransLog With {.vehicleNo = "浙C001", .loadSite = "矿山", .unLoadSite = "工地", .loadDate = load, .unloadDate = unload,
            .materialName = "黄砂", .distance = 12.5D, .weight = 30D, .materialDensity = 1.5D, .totalPrice = 300D, .createDate = load,
            .loadLng = 120.1D, .loadLat = 30.2D, .unloadLng = 120.3D, .unloadLat = 30.4D}
        ' Insert returns the new trip's sn, which the details then reference.
        Dim sn = m.Insert(cs, trip)
        Assert.True(sn > 0)
        Dim sn2 = m.Insert(cs, New ClassTransLog With {.vehicleNo = "浙C001", .loadSite = "矿山", .unLoadSite = "码头", .loadDate = load.AddHours(3),
            .unloadDate = load.AddHours(4), .materialName = "石子", .createDate = load})
        ' Consecutive inserts get consecutive sn values.
        Assert.Equal(sn + 1, sn2)

        Dim dm As New ClassTransLogDetailsManager
        For i As Integer = 1 To 2
            ' Details point at their trip through transLogIndex; the second detail has inWeight 10
            ' × 2 = 20 and runIndex 2.
            Assert.Equal(1, dm.Insert(cs, New ClassTransLogDetails With {.transLogIndex = sn, .zoneName = "区" & i, .inWeight = 10D * i, .outWeight = 1D,
                .inDate = load.AddMinutes(i), .outDate = load.AddMinutes(i + 10), .inOil = 5D, .outOil = 4D, .createDate = load, .runIndex = i}))
        Next
        ' A Nothing detail is refused with -1 rather than an exception.
        Assert.Equal(-1, dm.Insert(cs, CType(Nothing, ClassTransLogDetails)))

        ' Trips come back in sn order, each with its details attached; a trip without details has
        ' an empty list, not Nothing.
        Dim trips = m.GetListByVehicleNo(cs, "浙C001")
        Assert.Equal({sn, sn2}, trips.Select(Function(x) x.sn).ToArray)
        Assert.Equal({"区1", "区2"}, trips(0).logDetails.Select(Function(d) d.zoneName).ToArray)
        Assert.Equal({20D, 1D, 2D}, {trips(0).logDetails(1).inWeight, trips(0).logDetails(1).outWeight, CDec(trips(0).logDetails(1).runIndex)})
        Assert.Empty(trips(1).logDetails)
        Dim got = m.GetClassByFlag(cs, sn)
        Assert.Equal({"矿山", "工地", "黄砂"}, {got.loadSite, got.unLoadSite, got.materialName})
        Assert.Equal({12.5D, 30D, 1.5D, 300D, 120.1D, 30.4D}, {got.distance, got.weight, got.materialDensity, got.totalPrice, got.loadLng, got.unloadLat})
        Assert.Equal({load, unload}, {got.loadDate, got.unloadDate})
        ' Finding a trip by plate within its load and unload times also loads its two details.
        Assert.Equal(2, m.GetClassByVehicleNo(cs, "浙C001", load, unload).logDetails.Count)
        ' The window from load+1h to load+5h takes in only the second trip, loaded at load+3h; the
        ' plate 浙C002 adds nothing.
        Assert.Equal({sn2}, m.GetListByVehicleNo(cs, "浙C001,浙C002", load.AddHours(1), load.AddHours(5)).Select(Function(x) x.sn).ToArray)

        got.loadSite = "新矿山"
        got.totalPrice = 320D
        Assert.Equal(1, m.Update(cs, got))
        ' totalPrice is formatted so the check does not depend on the stored decimal scale.
        Assert.Equal({"新矿山", "320"}, {m.GetClassByFlag(cs, sn).loadSite, m.GetClassByFlag(cs, sn).totalPrice.ToString("0")})
        Assert.Equal(1, m.Delete(cs, got))
        Assert.Equal(1, m.DeleteByFlag(cs, sn2))
        ' After deleting both trips, one by object and one by sn, the plate has no trips left.
        Assert.Empty(m.GetListByVehicleNo(cs, "浙C001"))
        Assert.Null(m.GetClassByFlag(cs, sn))
    End Sub

    <Fact>
    Public Sub Orders_InsertFindByNumberLatestPerPlateByVehicleAndFromStaging()
        Dim m As New ClassTransOrdersManager
        ' The plate has a trailing blank and the order number lookup below has a leading blank;
        ' the read-back values show both are trimmed.
        Assert.Equal(1, m.Insert(cs, New ClassTransOrders With {.vehicleNo = "浙A002 ", .departAddr = "杭州", .destAddr = "宁波", .orderNo = "N1"}))
        Dim o = m.GetClassByOrderNo(cs, " N1")
        Assert.Equal({"浙A002", "杭州", "宁波"}, {o.vehicleNo, o.departAddr, o.destAddr})
        Assert.Null(m.GetClassByOrderNo(cs, "N9"))
        ' The latest order for the plate is N1; an unknown plate gives Nothing.
        Assert.Equal("N1", m.GetLastTransOrdersByVehicleno(cs, "浙A002").orderNo)
        Assert.Null(m.GetLastTransOrdersByVehicleno(cs, "浙Z999"))
        ' OLD1 is an order already in the database under the same vsn; vsn 1 has no orders.
        Assert.Equal({"N1", "OLD1"}, m.GetListByVsn(cs, 2).Select(Function(x) x.orderNo).OrderBy(Function(x) x).ToArray)
        Assert.Empty(m.GetListByVsn(cs, 1))

        ' Staging rows carry an operation state, here one insert and one delete.
        Dim staged = m.GetListFromTemp(cs)
        Assert.Equal({"TMP1:insert", "TMP2:delete"}, staged.Select(Function(x) x.orderNo & ":" & x.oprState.ToString).OrderBy(Function(x) x).ToArray)
        ' TruncateTmp empties the staging table, so a second read returns nothing.
        m.TruncateTmp(cs)
        Assert.Empty(m.GetListFromTemp(cs))
    End Sub

    <Fact>
    Public Sub Prices_CrudAndLookupByCentreWithSubstringOrExactName()
        Dim m As New ClassTransPriceManager
        ' Two materials of centre 5 share the text 黄砂, and a third row with the same name sits in
        ' centre 6.
        For Each p In {New ClassTransPrice With {.materialName = "黄砂", .centersn = 5, .materialPrice = 50D, .materialDensity = 3D, .fstKmPrice = 10D, .stepKmPrice = 2D, .maxKmLimit = 100},
                       New ClassTransPrice With {.materialName = "粗黄砂", .centersn = 5, .materialPrice = 60D, .materialDensity = 3D},
                       New ClassTransPrice With {.materialName = "黄砂", .centersn = 6, .materialPrice = 70D, .materialDensity = 3D}}
            Assert.Equal(1, m.Insert(cs, p))
        Next
        ' The list lookup matches by substring within the centre: both names contain 黄砂, and the
        ' centre 6 row is excluded.
        Assert.Equal({"粗黄砂", "黄砂"}, m.GetListByCentersn(cs, 5, "黄砂").Select(Function(x) x.materialName).OrderBy(Function(x) x).ToArray)
        Assert.Equal(2, m.GetListByCentersn(cs, 5, "").Count)
        Assert.Empty(m.GetListByCentersn(cs, 5, "石"))
        ' The single lookup trims the name and needs an exact match, so 黄 alone finds nothing.
        Dim p1 = m.GetClassByCentersn(cs, 5, " 黄砂 ")
        Assert.Equal({50D, 3D, 10D, 2D, 100D}, {p1.materialPrice, p1.materialDensity, p1.fstKmPrice, p1.stepKmPrice, CDec(p1.maxKmLimit)})
        Assert.Null(m.GetClassByCentersn(cs, 5, "黄"))
        ' Volume is 10 / 3 = 3.33; 4 km bills 10 + 3 × 2 = 16 per unit, giving 3.33 × 16 = 53.28;
        ' material costs 3.33 × 50 = 166.5; the total is 219.78.
        Assert.Equal(219.78D, m.GetClassByFlag(cs, p1.sn).GetTotalPrice(10D, 4D))

        p1.materialPrice = 55D
        Assert.Equal(1, m.Update(cs, p1))
        Assert.Equal(55D, m.GetClassByFlag(cs, p1.sn).materialPrice)
        ' Deleting by object and by sn each remove one row, which leaves centre 5 empty.
        Assert.Equal(1, m.Delete(cs, p1))
        Assert.Null(m.GetClassByFlag(cs, p1.sn))
        Dim p2 = m.GetClassByCentersn(cs, 5, "粗黄砂")
        Assert.Equal(1, m.DeleteByFlag(cs, p2.sn))
        Assert.Empty(m.GetListByCentersn(cs, 5, ""))
    End Sub

    <Fact>
    Public Sub TransPrice_BillsWholeKilometresWithAOneKilometreMinimum()
        Dim p As New ClassTransPrice With {.materialDensity = 3D, .fstKmPrice = 10D, .stepKmPrice = 2D, .materialPrice = 50D}
        ' Volume 10 / 3 = 3.33; 3.5 km bills 3 km, 3.6 km bills 4 km, 0.3 km bills 1 km.
        Assert.Equal({3.33D * 14D, 3.33D * 16D, 3.33D * 10D}, {p.GetTransPriceTotal(10D, 3.5D), p.GetTransPriceTotal(10D, 3.6D), p.GetTransPriceTotal(10D, 0.3D)})
        ' Material cost is volume times unit price: 3.33 × 50 = 166.5.
        Assert.Equal(166.5D, p.GetMaterialPriceTotal(10D))
        ' With zero density the volume, transport cost and total all come out 0 rather than
        ' failing on the division.
        p.materialDensity = 0D
        Assert.Equal({0D, 0D, 0D}, {p.GetSize(10D), p.GetTransPriceTotal(10D, 4D), p.GetTotalPrice(10D, 4D)})
    End Sub

    <Fact>
    Public Sub WeChat_BindingsAndActionLogFilteredByCode()
        Dim m As New ClassWeiXinManager
        ' Here the connection string comes after the account fields, and the centre number comes
        ' last.
        Assert.Equal(1, m.InsertWeixin("wx1", "srv", "u1", "p1", cs, 7))
        Dim w = m.GetWeiXinByWeixin("wx1", cs)
        Assert.Equal({"srv", "u1", "p1", "wx1", "7"}, {w.server, w.userName, w.pwd, w.weiXin, w.centersn.ToString})
        Assert.InRange(w.createDate, Now.AddMinutes(-5), Now.AddMinutes(5))
        Assert.Equal(1, m.UpdateWeixinByWeiXin("wx1", "srv2", "u2", "p2", cs, 8))
        w = m.GetWeiXinByWeixin("wx1", cs)
        Assert.Equal({"srv2", "u2", "p2", "8"}, {w.server, w.userName, w.pwd, w.centersn.ToString})
        ' Updating a binding that does not exist changes 0 rows.
        Assert.Equal(0, m.UpdateWeixinByWeiXin("wx9", "s", "u", "p", cs, 1))
        Assert.Equal(1, m.DeleteWeixin("wx1", cs))
        Assert.Null(m.GetWeiXinByWeixin("wx1", cs))

        Assert.Equal(1, m.InsertWeixinLog("wx1", "srv", "u", "p", cs, EnumACKResult.AllTime, "all"))
        Assert.Equal(1, m.InsertWeixinLog("wx1", "srv", "u", "p", cs, EnumACKResult.Mounth, "month"))
        ' Logs for the same account are told apart by action code, and each returns the tag stored
        ' with it.
        Assert.Equal("month", m.GetWeiXinLogByWeixin("wx1", cs, EnumACKResult.Mounth).tag)
        Dim l = m.GetWeiXinLogByWeixin("wx1", cs, EnumACKResult.AllTime)
        Assert.Equal({"all", "srv", "wx1", "AllTime"}, {l.tag, l.server, l.weixin, l.actCode.ToString})
        ' The 成功_确认 code also finds a row, although this test wrote none with it.
        Assert.NotNull(m.GetWeiXinLogByWeixin("wx1", cs, EnumACKResult.成功_确认))
        ' An account with no log gives Nothing.
        Assert.Null(m.GetWeiXinLogByWeixin("wx2", cs, EnumACKResult.AllTime))
    End Sub

    <Fact>
    Public Sub WorkDays_StoreUpdateAndTextForm()
        Dim m As New ClassWorkDaySetManager
        ' A work-day row is keyed by terminal and work-day number and carries raw bytes.
        Assert.Equal(1, m.InsertWorkDaySet("T1", 3, New Byte() {1, 2, &HAB}, cs))
        Dim w = m.GetWorkDaySetByTid("T1", cs, 3)
        Assert.Equal({"T1", "3"}, {w.terminalid, w.workDay.ToString})
        Assert.Equal(New Byte() {1, 2, &HAB}, w.data)
        Assert.True(w.Sn > 0)
        Assert.Equal(1, m.UpdateWorkDaySet("T1", 3, New Byte() {9}, cs))
        ' Updating a work day that has no row changes 0 rows.
        Assert.Equal(0, m.UpdateWorkDaySet("T1", 4, New Byte() {9}, cs))
        Assert.Equal(New Byte() {9}, m.GetWorkDaySetByTid("T1", cs, 3).data)
        Assert.Null(m.GetWorkDaySetByTid("T1", cs, 4))

        w.data = New Byte() {&H1A, &H2B}
        ' ToString writes comma-separated fields ending in tid, work day and the data as uppercase
        ' hex with no separators.
        Dim s As String = w.ToString
        Assert.EndsWith(",T1,3,1A2B", s)
        Dim back As New ClassWorkDaySet
        ' FromStr starts at the index it is given, so the leading x is skipped, and the round trip
        ' reproduces the same text and bytes.
        Assert.True(back.FromStr(("x," & s).Split(","c), 1))
        Assert.Equal(s, back.ToString)
        Assert.Equal(New Byte() {&H1A, &H2B}, back.data)
        ' An unparsable date field makes FromStr return False.
        Assert.False(New ClassWorkDaySet().FromStr({"1", "notadate", "T1", "3", "1A"}, 0))
    End Sub

    <Fact>
    Public Sub ZoneAlerts_RoundTripTimesAndBatchReport()
        Dim outA As New ClassZoneAlert With {.Vsn = 7, .ZoneSn = 3, .ZoneName = "中转库A", .ZoneAlertType = EnumZoneState.出区域, .Speed = 40, .SystemTime = New Date(2024, 5, 6, 10, 0, 0)}
        Dim inA As New ClassZoneAlert With {.Vsn = 7, .ZoneSn = 3, .ZoneName = "中转库A", .ZoneAlertType = EnumZoneState.入区域, .Speed = 5, .SystemTime = New Date(2024, 5, 6, 10, 5, 30)}
        Dim rep As New ClassZoneAlertReport With {.Vsn = 7, .LastOutZoneAlert = outA, .InZoneAlert = inA}
        ' ZoneOutTime is the seconds from the last exit to the entry, 10:05:30 − 10:00:00 = 330;
        ' ZoneInTime stays 0 while no later exit is set.
        Assert.Equal({330L, 0L}, {rep.ZoneOutTime, rep.ZoneInTime})
        ' The string forms print those seconds as h:mm:ss.
        Assert.Equal({"0:05:30", "0:00:00"}, {rep.ZoneOutTimeString, rep.ZoneInTimeString})

        ' ToString and FromStr round-trip the report together with both alerts.
        Dim back = New ClassZoneAlertReport().FromStr(rep.ToString)
        Assert.Equal(rep.ToString, back.ToString)
        Assert.Equal({"中转库A", "40", "5"}, {back.LastOutZoneAlert.ZoneName, back.LastOutZoneAlert.Speed.ToString, back.InZoneAlert.Speed.ToString})
        Assert.Equal(330L, back.ZoneOutTime)
        ' An exit one hour after the entry makes the time inside the zone 1:00:00.
        back.OutZoneAlert = New ClassZoneAlert().FromString(New ClassZoneAlert With {.ZoneAlertType = EnumZoneState.出区域, .SystemTime = inA.SystemTime.AddHours(1)}.ToString)
        Assert.Equal("1:00:00", back.ZoneInTimeString)

        ' ClassZoneAlert texts are '*'-separated; too few fields or a non-numeric first field give
        ' Nothing.
        Assert.Null(New ClassZoneAlert().FromString("1*2*x"))
        Assert.Null(New ClassZoneAlert().FromString("a*2*x*1*0*" & Now))
        Assert.Null(New ClassZoneAlert().FromString("1*2*x*1*0"))
        ' Report texts are '|'-separated, and a part that does not parse, including a non-numeric
        ' first field, gives Nothing.
        Assert.Null(New ClassZoneAlertReport().FromStr("7|x"))
        Assert.Null(New ClassZoneAlertReport().FromStr("x|" & outA.ToString & "|" & inA.ToString & "|" & outA.ToString))

        Dim events As New List(Of String)
        Dim f As New ClassZoneReportFilter
        AddHandler f.FilterBegin, Sub(s, za, zt) events.Add("begin " & zt.ToString & " " & za.Speed)
        AddHandler f.FilterChange, Sub(s, za, zt) events.Add("change " & zt.ToString & " " & za.Speed)
        ' Speed carries the list index, so each event names the alert that raised it.
        Dim types = {EnumZoneState.未知, EnumZoneState.出区域, EnumZoneState.出区域, EnumZoneState.入区域, EnumZoneState.未知, EnumZoneState.入区域, EnumZoneState.出区域}
        f.BatchReport(types.Select(Function(t, i) New ClassZoneAlert With {.ZoneAlertType = t, .Speed = CUShort(i)}).ToList)
        ' 未知 items and repeats of the current state raise nothing, and a new state raises
        ' FilterChange; the first known state after a 未知 raises FilterBegin again, so index 1
        ' begins, 3 changes, 5 begins and 6 changes.
        Assert.Equal({"begin 出区域 1", "change 入区域 3", "begin 入区域 5", "change 出区域 6"}, events.ToArray)
    End Sub

    <Fact>
    Public Sub WeatherRecipients_CrudAndRoleAccountFilters()
        Dim m As New ClassZenrirenWeatherAlertUserManager
        ' Roles are created from their numeric values 1 and 2.
        Dim role1 = CType(1, EnumZenriRenUserRole), role2 = CType(2, EnumZenriRenUserRole)
        For Each u In {New ClassZenrirenWeatherAlertUser With {.accountName = "a1", .userRole = role1, .userName = " 张三 ", .phone = "139"},
                       New ClassZenrirenWeatherAlertUser With {.accountName = "a1", .userRole = role2, .userName = "李四", .phone = "138"},
                       New ClassZenrirenWeatherAlertUser With {.accountName = "a2", .userRole = role1, .userName = "王五", .phone = "137"}}
            Assert.Equal(1, m.Insert(cs, u))
        Next
        Dim names = Function(role As EnumZenriRenUserRole, account As String) m.GetListByUserRoleAccount(cs, role, account).Select(Function(x) x.userName).OrderBy(Function(x) x).ToArray
        ' 所有角色 with a blank or Nothing account applies neither filter and returns all three users.
        Assert.Equal(3, names(EnumZenriRenUserRole.所有角色, "  ").Length)
        Assert.Equal(3, names(EnumZenriRenUserRole.所有角色, Nothing).Length)
        ' Stored names are trimmed, so " 张三 " comes back as 张三.
        Assert.Equal({"张三", "王五"}.OrderBy(Function(x) x).ToArray, names(role1, ""))
        ' The account filter trims its argument.
        Assert.Equal({"张三", "李四"}.OrderBy(Function(x) x).ToArray, names(EnumZenriRenUserRole.所有角色, " a1 "))
        Assert.Equal({"李四"}, names(role2, "a1"))
        Assert.Empty(names(role2, "a2"))

        ' GetClassByFlag looks up by account name.
        Dim a2 = m.GetClassByFlag(cs, "a2")
        Assert.Equal({"王五", "137", "a2"}, {a2.userName, a2.phone, a2.accountName})
        Assert.Equal(role1, a2.userRole)
        Assert.Equal("王五", m.GetClassBySn(cs, a2.sn).userName)
        ' GetListByFlag filters by role number, and only 李四 has role 2.
        Assert.Equal({"李四"}, m.GetListByFlag(cs, 2).Select(Function(x) x.userName).ToArray)

        a2.phone = " 136 "
        a2.userRole = role2
        Assert.Equal(1, m.Update(cs, a2))
        ' Update trims the phone and stores the new role, which reads back as byte 2.
        Assert.Equal({"136", "2"}, {m.GetClassBySn(cs, a2.sn).phone, CByte(m.GetClassBySn(cs, a2.sn).userRole).ToString})
        ' A record matching no stored row updates 0 rows.
        Assert.Equal(0, m.Update(cs, New ClassZenrirenWeatherAlertUser With {.accountName = "a9"}))
        Assert.Equal(1, m.Delete(cs, a2))
        Assert.Null(m.GetClassBySn(cs, a2.sn))
        Assert.Equal(1, m.DeleteByFlag(cs, m.GetClassByFlag(cs, "a1").sn))
        ' Only 李四 remains after the two deletes.
        Assert.Equal(1, names(EnumZenriRenUserRole.所有角色, "").Length)
    End Sub
End Class

Public Class TrialExpiryTests
    <Fact>
    Public Sub ClassTrial_RaisesOnEachMinuteTickOnlyPastItsEndDate()
        ' The first trial ended five minutes ago and the second ends tomorrow, so only the first
        ' should raise.
        Dim expired As New ClassTrial(Now.AddMinutes(-5))
        Dim current As New ClassTrial(Now.AddDays(1))
        ' The event arrives on another thread, so the test blocks on a ManualResetEventSlim
        ' instead of polling.
        Dim fired As New Threading.ManualResetEventSlim
        Dim currentFired As Boolean = False
        Dim seen As Date = Nothing
        AddHandler expired.Trial_Arrial, Sub(s, d)
                                             seen = d
                                             fired.Set()
                                         End Sub
        AddHandler current.Trial_Arrial, Sub(s, d) currentFired = True
        Dim started = Now
        ' The check runs on a minute tick, so the first event is expected between 55 and 70
        ' seconds after construction.
        Assert.True(fired.Wait(TimeSpan.FromSeconds(70)))
        Assert.InRange((Now - started).TotalSeconds, 55, 70)
        ' The event passes the trial's end date, about five minutes before the test started.
        Assert.InRange(seen, started.AddMinutes(-6), started.AddMinutes(-4))
        ' The pause lets the unexpired trial reach the same tick before the test checks that it
        ' stayed silent.
        Threading.Thread.Sleep(2000)
        Assert.False(currentFired)
    End Sub
End Class
