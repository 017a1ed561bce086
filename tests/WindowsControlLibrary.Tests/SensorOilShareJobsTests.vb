Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Starts one SQL Server instance that xUnit shares across every test in SensorOilShareJobsTests,
''' so rows written by one test stay in the database for the others. The tests keep apart by using
''' distinct keys: F1 and F2, S100 and S200, 12 and 123, vsn 7, 21 and 22, and groups g1 to g3.
''' </summary>
Public Class SensorOilShareFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer()

    ''' <summary>
    ''' Returns a connection that is already open; the caller owns it and must dispose it. Execute
    ''' and Scalar each use a new one for a single statement.
    ''' </summary>
    Public Function Open() As SqlConnection
        Dim c As New SqlConnection(Sql.ConnectionString)
        c.Open()
        Return c
    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery. The Using block disposes the command
    ''' and the connection even though Return leaves from inside it.
    ''' </summary>
    Public Function Execute(ByVal sql As String) As Integer
        Using c = Open(), cmd As New SqlCommand(sql, c)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as Object, so callers convert it themselves, for
    ''' example with CInt on a count.
    ''' </summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using c = Open(), cmd As New SqlCommand(sql, c)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs once, after the last test of the class, and stops the database process that every test
    ''' used.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

Public Class SensorOilShareJobsTests
    Implements IClassFixture(Of SensorOilShareFixture)
    Private ReadOnly db As SensorOilShareFixture
    Private ReadOnly dbStr As String

    Public Sub New(ByVal fixture As SensorOilShareFixture)
        db = fixture
        ' Kept as text because every manager method under test takes a connection string as its
        ' first argument.
        dbStr = fixture.Sql.ConnectionString
    End Sub

    <Fact>
    Public Sub ApprovalFlows_InsertFindUpdateDelete()
        Dim m As New ClassCAR_APPLY_FLOWManager
        ' The apostrophe in DESCRIPTION checks that the text goes into the table and comes back
        ' unchanged. CREATE_TIME is left unset.
        Dim f As New ClassCAR_APPLY_FLOW With {.FLOW_ID = "F1", .FLOW_NAME = "用车审批", .LEADER_ORG_CODE = "ORG01", .LEADER_ORG_NAME = "车队", .LIMIT_DAYS = 3, .DESCRIPTION = "it's urgent"}
        Assert.Equal(1, m.Insert(dbStr, f))
        Assert.Equal(1, m.Insert(dbStr, New ClassCAR_APPLY_FLOW With {.FLOW_ID = "F2", .FLOW_NAME = "加油审批", .LEADER_ORG_CODE = "ORG02", .LEADER_ORG_NAME = "财务", .LIMIT_DAYS = 1, .DESCRIPTION = ""}))

        Dim back = m.GetClassByFLOW_ID(dbStr, "F1")
        ' LIMIT_DAYS goes through CStr so that all six fields can be compared in one string array.
        Assert.Equal({"F1", "用车审批", "ORG01", "车队", "3", "it's urgent"}, {back.FLOW_ID, back.FLOW_NAME, back.LEADER_ORG_CODE, back.LEADER_ORG_NAME, CStr(back.LIMIT_DAYS), back.DESCRIPTION})
        ' CREATE_TIME was never set on f, so the value read back is filled in when the row is
        ' written. A one-minute window on either side of now allows for run time.
        Assert.InRange(CDate(back.CREATE_TIME), Now.AddMinutes(-1), Now.AddMinutes(1))

        ' Both filters match part of the stored text: the name filter occurs in both names, and
        ' ORG0 begins both org codes. The ids are sorted so the check does not depend on row
        ' order.
        Assert.Equal({"F1", "F2"}, m.GetListByFlowNameorgCode(dbStr, "审批", "ORG0").Select(Function(x) x.FLOW_ID).OrderBy(Function(x) x))
        ' 01 sits at the end of ORG01, so the org filter is not only a prefix match.
        Assert.Equal({"F1"}, m.GetListByFlowNameorgCode(dbStr, "用车", "01").Select(Function(x) x.FLOW_ID))
        ' The name filter alone would match F1, but F1's org code is ORG01. Both filters must
        ' hold, so nothing comes back.
        Assert.Empty(m.GetListByFlowNameorgCode(dbStr, "用车", "ORG02"))

        f.FLOW_NAME = "用车审批(新)"
        f.LIMIT_DAYS = 5
        ' f still carries FLOW_ID F1, and the new values are read back under that id. So Update
        ' writes to the row with f's FLOW_ID and reports one changed row.
        Assert.Equal(1, m.Update(dbStr, f))
        back = m.GetClassByFLOW_ID(dbStr, "F1")
        Assert.Equal({"用车审批(新)", "5"}, {back.FLOW_NAME, CStr(back.LIMIT_DAYS)})

        Assert.Equal(1, m.Delete(dbStr, f))
        ' The id is passed with spaces on both sides and still removes F2.
        Assert.Equal(1, m.DeleteByFLOW_ID(dbStr, " F2 "))
        ' A missing id gives Nothing, not an empty object.
        Assert.Null(m.GetClassByFLOW_ID(dbStr, "F1"))
        ' With both rows deleted, even blank filters return an empty list.
        Assert.Empty(m.GetListByFlowNameorgCode(dbStr, "", ""))
    End Sub

    <Fact>
    Public Sub Health_GetListReturnsTheMatchingRowsAndTextRoundTrips()
        Dim m As New ClassHealthInfoManager
        ' Each pair is a terminal id and a health id. H1 gets two rows, ids 1 and 2, so the
        ' health-id filter has something to leave out.
        For Each r In {({"H1", 1}), ({"H1", 2}), ({"H2", 1}), ({"H3", 1})}
            Assert.Equal(1, m.Insert(dbStr, New ClassHealthInfo With {.terminalid = r(0), .healthId = CType(r(1), EnumHealthID), .healthInfo = "心率" & r(1), .humanName = "张三"}))
        Next
        ' The first argument is a comma-separated list of terminal ids and the second is the
        ' health id. Only the id-1 rows of H1 and H2 are expected, which leaves out H3 and H1's
        ' id-2 row.
        Dim list = m.GetList(dbStr, "H1,H2", "1")
        Assert.Equal({"H1 1 心率1", "H2 1 心率1"}, list.Select(Function(h) h.terminalid & " " & CInt(h.healthId) & " " & h.healthInfo).OrderBy(Function(x) x))

        Dim h0 As New ClassHealthInfo With {.sn = 9, .terminalid = "H9", .createDate = New Date(2026, 3, 4, 5, 6, 7), .healthId = CType(2, EnumHealthID), .healthInfo = "血压,偏高", .humanName = "李四"}
        Dim h1 As New ClassHealthInfo
        ' ToString joins the fields with commas, and FromString takes the split parts back.
        ' healthInfo holds an ASCII comma, which would shift every later field after the split.
        ' The next assertion expects it back as a full-width comma, so ToString swaps the comma
        ' before joining.
        Assert.True(h1.FromString(h0.ToString.Split(","c)))
        Assert.Equal({"9", "H9", "2", "血压，偏高", "李四"}, {CStr(h1.sn), h1.terminalid, CStr(CInt(h1.healthId)), h1.healthInfo, h1.humanName})
        ' createDate also goes through the text form and must come back to the same second.
        Assert.Equal(h0.createDate, h1.createDate)
    End Sub

    <Fact>
    Public Sub Sensors_CrudLookupsAndHashAfterInit()
        Dim m As New ClassOCSensorConfigManager
        ' installPos is set only on this sensor, so the lookup below can check that it came back.
        Dim s1 As New ClassOCSensorConfig With {.terminalid = "S100", .sensorID = 1, .sensorType = EnumExternalDeviceIDF3.油位传感器, .displayName = "左油箱", .installPos = "左"}
        Assert.Equal(1, m.Insert(dbStr, s1))
        Assert.Equal(1, m.Insert(dbStr, New ClassOCSensorConfig With {.terminalid = "S100", .sensorID = 2, .sensorType = EnumExternalDeviceIDF3.油耗传感器, .displayName = "油耗"}))
        Assert.Equal(1, m.Insert(dbStr, New ClassOCSensorConfig With {.terminalid = "S200", .sensorID = 1, .sensorType = EnumExternalDeviceIDF3.油位传感器, .displayName = "油位"}))

        ' The sensor id comes first and the terminal id second.
        Dim found = m.GetClassByTidSensorID(dbStr, 1, "S100")
        Assert.Equal({"S100", "1", "左油箱", "左"}, {found.terminalid, CStr(found.sensorID), found.displayName, found.installPos})
        Assert.Equal(EnumExternalDeviceIDF3.油位传感器, found.sensorType)
        ' sn is not set on s1; it is read back from the row, and GetClassByFlag finds the row by
        ' it.
        Assert.Equal("左油箱", m.GetClassByFlag(dbStr, found.sn).displayName)
        ' Only S100's two sensors count. S200 also has a sensor 1, but under another terminal.
        Assert.Equal(2, m.GetListByTid(dbStr, "S100").Count)

        found.displayName = "主油箱"
        Assert.Equal(1, m.Update(dbStr, found))
        Assert.Equal("主油箱", m.GetClassByFlag(dbStr, found.sn).displayName)

        ' GetConfigFromHash answers from what InitHash loaded. It sees the renamed sensor because
        ' InitHash runs after the Update.
        m.InitHash(dbStr)
        ' With only a terminal id, every cached sensor of that terminal comes back as a list.
        Assert.Equal(2, m.GetConfigFromHash("S100").Count)
        Assert.Equal("油耗", m.GetConfigFromHash("S100", EnumExternalDeviceIDF3.油耗传感器).Single.displayName)
        ' Adding the sensor id narrows the result to one entry. A sensor id with no entry gives
        ' Nothing, and so does a terminal with nothing cached.
        Assert.Equal("主油箱", m.GetConfigFromHash("S100", EnumExternalDeviceIDF3.油位传感器, 1).displayName)
        Assert.Null(m.GetConfigFromHash("S100", EnumExternalDeviceIDF3.油位传感器, 2))
        Assert.Null(m.GetConfigFromHash("S999"))

        Assert.Equal(1, m.Delete(dbStr, found))
        Assert.Null(m.GetClassByTidSensorID(dbStr, 1, "S100"))
        ' S200's row is looked up by terminal and sensor id only to get its sn for DeleteByFlag.
        Assert.Equal(1, m.DeleteByFlag(dbStr, m.GetClassByTidSensorID(dbStr, 1, "S200").sn))
    End Sub

    ''' <summary>
    ''' Polls the condition every 100 ms until it holds or the given seconds pass. It then checks
    ''' once more, so a change during the last sleep still counts.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim limit = Now.AddSeconds(seconds)
        While Now < limit
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Terminal ids 12 and 123 are chosen because one begins the other. A staging row for 12 must
    ''' change only 12's cached entries, and the count for 123 at the end checks that.
    ''' </summary>
    <Fact>
    Public Sub Sensors_StagingRowsUpdateOnlyTheirTerminalsCache()
        Dim m As New ClassOCSensorConfigManager
        Assert.Equal(1, m.Insert(dbStr, New ClassOCSensorConfig With {.terminalid = "12", .sensorID = 1, .sensorType = EnumExternalDeviceIDF3.油位传感器, .displayName = "a"}))
        Assert.Equal(1, m.Insert(dbStr, New ClassOCSensorConfig With {.terminalid = "123", .sensorID = 1, .sensorType = EnumExternalDeviceIDF3.油位传感器, .displayName = "b"}))
        m.InitHash(dbStr)
        Using conn = db.Open()
            ' The cache already holds both terminals from InitHash when the monitor starts. The
            ' connection is disposed as soon as EnableMonitor returns.
            m.EnableMonitor(conn, dbStr, False)
        End Using
        ' The new sensor goes into the main table, and a matching row is written by hand into
        ' OcSensorConfigTmp with oprState 1. The cache for 12 is then expected to reach two
        ' entries within ten seconds.
        Assert.Equal(1, m.Insert(dbStr, New ClassOCSensorConfig With {.terminalid = "12", .sensorID = 2, .sensorType = EnumExternalDeviceIDF3.油耗传感器, .displayName = "c"}))
        db.Execute("insert into OcSensorConfigTmp (sensorID, terminalID, displayName, installPos, sensorType, oprState) values (2, '12', 'c', '', 5, 1)")

        Assert.True(WaitFor(Function() m.GetConfigFromHash("12").Count = 2, 10))
        ' Both cached entries carry terminal id 12; none of 123's entries is mixed in.
        Assert.Equal({"12", "12"}, m.GetConfigFromHash("12").Select(Function(c) c.terminalid))
        Assert.Equal("c", m.GetConfigFromHash("12", EnumExternalDeviceIDF3.油耗传感器, 2).displayName)
        Assert.Equal(1, m.GetConfigFromHash("123").Count)
        ' The staging table is empty afterwards, so processed staging rows are removed from it.
        Assert.Equal(0, CInt(db.Scalar("select count(*) from OcSensorConfigTmp")))
    End Sub

    <Fact>
    Public Sub Fuel_ToF3WritesTypeCountTenthsReadingsAndTerminator()
        ' OilOmStr holds pairs separated by //. As the GetOil tests show, each pair is an oil
        ' amount, a *, and a sensor reading. The value 60.5 gives one pair a fractional oil
        ' amount.
        Dim om As New ClassOilOm With {.OilOmStr = "0*100//30*500//60.5*900", .sensorType = CType(2, EnumSensorType)}
        Dim f3 = om.ToF3()
        Dim content As Byte() = {6, 3, 0, 0, 0, 0, 0, 0, 0, 100, 0, 0, 1, 44, 0, 0, 1, 244, 0, 0, 2, 93, 0, 0, 3, 132, 255, 255, 255, 255}
        Assert.Equal(New Byte() {3, 6, CByte(content.Length)}.Concat(content), f3)
    End Sub

    <Fact>
    Public Sub Fuel_GetFromTxtFileGroupsRowsByTheThirdColumn()
        Dim unformat As String = ""
        ' unformat is passed ByRef and collects the lines that could not be parsed. Rows that
        ' share a third-column value are merged into one ClassOilOm, with their pairs joined by
        ' //.
        Dim list = New ClassOilOmManager().GetFromTxtFile(Path.Combine(StandInProcess.Root, "tests/WindowsControlLibrary.Tests/data/fuel_curve.csv"), unformat)
        Assert.Equal({"A 0*100//30*500//60*900", "B 10*200"}, list.Select(Function(o) o.VehicleType & " " & o.OilOmStr).OrderBy(Function(x) x))
        Assert.Contains("坏行", unformat)
    End Sub

    <Fact>
    Public Sub Fuel_SynOilOmThenGetOilInterpolatesTheCurve()
        Dim m As New ClassOilOmManager
        Using conn = db.Open()
            ' InsertOilOmByVsn writes the curve for vsn 7, and SynOilOm loads the stored curves
            ' into the manager. That is why GetOil below works after the connection is closed.
            Assert.Equal(1, m.InsertOilOmByVsn(conn, 7, "0*100//30*500//60*900", "A"))
            m.SynOilOm(conn)
        End Using
        Dim minOil, maxOil As Decimal
        ' Worked numbers: 700 lies between readings 500 and 900, whose oil values are 30 and 60.
        ' The oil is therefore 30 + (700 - 500) / 400 * 30 = 45. Divided by the curve's largest
        ' oil, 60, that gives 0.75. minOil and maxOil come back through ByRef as 0 and 60.
        Assert.Equal(0.75D, m.GetOil(7, 700, EnumSensorType.一路油量传感器, minOil, maxOil))
        Assert.Equal({0D, 60D}, {minOil, maxOil})
        ' An unknown vsn gives -1.
        Assert.Equal(-1D, m.GetOil(8, 700, EnumSensorType.一路油量传感器, minOil, maxOil))
        ' The sensor type is part of the lookup: the same vsn asked under 所有油量传感器 also gives -1.
        Assert.Equal(-1D, m.GetOil(7, 700, EnumSensorType.所有油量传感器, minOil, maxOil))
    End Sub

    <Fact>
    Public Sub Fuel_GetOilPastTheEndsOfRisingAndFallingCurves()
        Dim m As New ClassOilOmManager
        ' BatchSynOilOm loads a parsed curve straight into memory, without the database. vsn 2
        ' gets the same points with the oil values reversed, so its oil falls as the reading
        ' rises.
        m.BatchSynOilOm(1, New ClassOilOm With {.OilOmStr = "0*100//30*500//60*900"}.OilOmList)
        m.BatchSynOilOm(2, New ClassOilOm With {.OilOmStr = "60*100//30*500//0*900"}.OilOmList)
        Dim results As New List(Of Decimal)
        For Each vsn In {1, 2}
            For Each reading In {50D, 950D}
                results.Add(m.GetOil(vsn, reading, EnumSensorType.所有油量传感器, 0, 0))
            Next
        Next
        ' Readings past the ends clamp to the end points. On the rising curve, 50 is below the
        ' first reading 100 and gives 0, and 950 is above 900 and gives 1 (60 of 60). The falling
        ' curve gives 1 and 0.
        Assert.Equal({0D, 1D, 1D, 0D}, results)
    End Sub

    <Fact>
    Public Sub Fuel_StagingRowsSkipABadRow()
        ' oprState 1 is a complete row. The next row has oprState 2 and a NULL curve.
        db.Execute("insert into oilOmTmp (vsn, oilOm, oprState, sensorType) values (21, '0*100//60*900', 1, 0)")
        db.Execute("insert into oilOmTmp (vsn, oilOm, oprState, sensorType) values (22, NULL, 2, 0)")
        Dim list = New ClassOilOmManager().GetOilOmFromDBTmp(dbStr)
        ' Only vsn 21 comes back, with DBOprState insert, so the row with no curve is dropped
        ' without stopping the read.
        Assert.Equal({"21 insert 0*100//60*900"}, list.Select(Function(o) o.Vsn & " " & o.DBOprState.ToString & " " & o.OilOmStr))
    End Sub

    <Fact>
    Public Sub SharedPoints_InsertOncePerGroupListUpdateDelete()
        Dim m As New ClassSharePointManager
        ' lat and lng take fractional values so that their round trip can be compared as text
        ' later.
        Assert.Equal(1, m.Insert(dbStr, New ClassSharePoint With {.groupName = "g1", .shareMan = 5, .tidList = "T1,T2", .lat = 30.25, .lng = 120.5, .memo = "仓库"}))
        ' A second row for group g1 is refused with -1 even under another shareMan, so there is
        ' one row per groupName.
        Assert.Equal(-1, m.Insert(dbStr, New ClassSharePoint With {.groupName = "g1", .shareMan = 6, .tidList = "T3"}))
        Assert.Equal(1, m.Insert(dbStr, New ClassSharePoint With {.groupName = "g2", .shareMan = 5, .tidList = "T3", .memo = "码头"}))

        ' GetListByFlag takes a terminal id and returns the groups whose tidList contains it.
        Assert.Equal({"g1"}, m.GetListByFlag(dbStr, "T2").Select(Function(p) p.groupName))
        Assert.Equal({"g1", "g2"}, m.GetListByShareMan(dbStr, 5).Select(Function(p) p.groupName).OrderBy(Function(x) x))
        Dim g1 = m.GetClassSharePointByGroupName(dbStr, "g1")
        Assert.Equal({"仓库", "T1,T2", "30.25", "120.5"}, {g1.memo, g1.tidList, CStr(g1.lat), CStr(g1.lng)})
        Dim back As New ClassSharePoint
        ' FromStr reads back what ToString wrote, including the comma inside tidList.
        Assert.True(back.FromStr(g1.ToString))
        Assert.Equal({"T1,T2", "仓库", "g1"}, {back.tidList, back.memo, back.groupName})
        ' The lookup needs both the terminal and the group name.
        Assert.Equal("g2", m.GetClassSharePointByTidGroupName(dbStr, "T3", "g2").groupName)

        g1.memo = "新仓库"
        Assert.Equal(1, m.Update(dbStr, g1))
        Assert.Equal("新仓库", m.GetClassSharePointByGroupName(dbStr, "g1").memo)
        g1.shareMan = 6
        ' Delete also matches on shareMan. With 6 nothing is removed and 0 comes back; with the
        ' original 5 the row goes.
        Assert.Equal(0, m.Delete(dbStr, g1))
        g1.shareMan = 5
        Assert.Equal(1, m.Delete(dbStr, g1))
        Assert.Null(m.GetClassSharePointByGroupName(dbStr, "g1"))
    End Sub

    <Fact>
    Public Sub SharedPoints_AddAndRemoveTidWithOverlappingIds()
        Dim m As New ClassSharePointManager
        ' 123 begins with 12, so adding 12 checks that a matching prefix is not taken to mean the
        ' id is already present.
        Assert.Equal(1, m.Insert(dbStr, New ClassSharePoint With {.groupName = "g3", .shareMan = 8, .tidList = "123,45"}))
        ' A new id is appended to the end of the list after a comma.
        Assert.Equal(1, m.AddTid(dbStr, "12", "g3"))
        Assert.Equal("123,45,12", m.GetClassSharePointByGroupName(dbStr, "g3").tidList)
        ' 45 is already in the list, so AddTid refuses it with -1.
        Assert.Equal(-1, m.AddTid(dbStr, "45", "g3"))
        ' Removing 12 must leave 123 untouched.
        Assert.Equal(1, m.RemoveTid(dbStr, "12", "g3"))
        Assert.Equal("123,45", m.GetClassSharePointByGroupName(dbStr, "g3").tidList)
        ' Removing the last entry also takes its comma, which leaves 123 alone.
        Assert.Equal(1, m.RemoveTid(dbStr, "45", "g3"))
        Assert.Equal("123", m.GetClassSharePointByGroupName(dbStr, "g3").tidList)
    End Sub
End Class
