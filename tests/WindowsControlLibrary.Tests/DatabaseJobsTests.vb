Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports WindowsControlLibrary.Mapx
Imports WindowsControlLibrary.ZenriRen

Public Class DatabaseJobsFixture
    Implements IDisposable
    ''' <summary>
    ''' xUnit creates one fixture for the class and disposes it after its last test, so every test
    ''' here shares one database built from the script.
    ''' </summary>
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/databasejobs.sql")

    Public Function Open() As SqlConnection
        ' Each test opens its own connection; the caller disposes it.
        Dim c As New SqlConnection(Sql.ConnectionString)
        c.Open()
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

Public Class DatabaseJobsTests
    Implements IClassFixture(Of DatabaseJobsFixture)
    Private ReadOnly db As DatabaseJobsFixture

    Public Sub New(ByVal fixture As DatabaseJobsFixture)
        db = fixture
    End Sub

    Private Shared Function ReadPlanetRow(ByVal conn As SqlConnection, ByVal vsn As Integer) As Object()
        ' Column order fixes the indices used by the tests: 0 longitude, 1 latitude, 2–3 shifted
        ' point, 4 speed, 5 direction, 6 time, 7 loaded, 8 power, 9 altitude, 10 oil.
        Using cmd As New SqlCommand("select Longitude, Latitude, BigLongitude, BigLatitude, Speed, Direction, PlanetTime, LoadedOn, PowerOn, altitude, oil from PlanetData where VehicleSN=@v", conn)
            cmd.Parameters.AddWithValue("@v", vsn)
            Using r As SqlDataReader = cmd.ExecuteReader
                Assert.True(r.Read)
                Dim row(r.FieldCount - 1) As Object
                r.GetValues(row)
                ' A second row would fail the test, so repeated writes for one vehicle must update
                ' its row, not add another.
                Assert.False(r.Read)
                Return row
            End Using
        End Using
    End Function

    <Fact>
    Public Sub InsertPlanetData_WritesThenUpdatesTheVehiclesRowThroughWritePlanetData()
        Using conn = db.Open()
            Dim t As New Date(2024, 5, 6, 7, 8, 9)
            Dim sm As New ClassSendMsg With {.MyRecLongtitude = 120.1, .MyRecLatitude = 30.2, .MyRecSpeed = 45, .MyRecAngel = 90, .MyRecDate = t,
                .IsValideGpsInfo = EnumIsValideGps.有定位, .IsLoadOn = EnumLoadOnState.满载, .IsPowerOn = EnumIsPowerOn.点火, .Oil = 12.5, .altitude = 50}
            InsertPlanetData(7, sm, conn)
            Dim row = ReadPlanetRow(conn, 7)
            ' VB's CInt(True) is -1, so Math.Abs lets a stored true compare as 1; the time is
            ' compared through its ticks.
            Assert.Equal({120.1D, 30.2D, 45D, 90D, CDec(t.Ticks), 1D, 1D, 50D, 12.5D},
                         {CDec(row(0)), CDec(row(1)), CDec(row(4)), CDec(row(5)), CDec(CDate(row(6)).Ticks), CDec(Math.Abs(CInt(row(7)))), CDec(Math.Abs(CInt(row(8)))), CDec(row(9)), CDec(row(10))})
            ' BigLongitude/BigLatitude hold the GCJ-02 shifted point, a few hundred metres off.
            Assert.InRange(CDbl(row(2)) - 120.1, 0.001, 0.01)
            Assert.InRange(Math.Abs(CDbl(row(3)) - 30.2), 0.001, 0.01)

            sm.MyRecLongtitude = 121.5
            ' The 反转 load state is stored as false.
            sm.IsLoadOn = EnumLoadOnState.反转
            InsertPlanetData(7, sm, conn)
            row = ReadPlanetRow(conn, 7)
            Assert.Equal(121.5D, CDec(row(0)))
            Assert.False(CBool(row(7)))

            sm.MyRecLongtitude = 122.5
            ' With altitude 40000 the write leaves the row as it was, so the longitude stays
            ' 121.5.
            sm.altitude = 40000
            InsertPlanetData(7, sm, conn)
            Assert.Equal(121.5D, CDec(ReadPlanetRow(conn, 7)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub InsertPlanetData_AccAndLoadStatesReadBackAsThemselves()
        Using conn = db.Open()
            ' A new vehicle is inserted so its VehicleSN comes from the database rather than a
            ' fixed number.
            Using cmd As New SqlCommand("INSERT INTO Vehicle (TerminalID, SimNO, VehicleNO) VALUES (N'T0009', N'13900000009', N'浙A90009')", conn)
                cmd.ExecuteNonQuery()
            End Using
            Dim vsn As Integer
            Using cmd As New SqlCommand("SELECT VehicleSN FROM Vehicle WHERE TerminalID = N'T0009'", conn)
                vsn = CInt(cmd.ExecuteScalar)
            End Using
            InsertPlanetData(vsn, New ClassSendMsg With {.MyRecLongtitude = 120.3, .MyRecLatitude = 30.1, .IsPowerOn = EnumIsPowerOn.未知, .IsLoadOn = EnumLoadOnState.重车}, conn)
            Dim back As ClassSendMsg = New ClassPlanetDataManager().GetLastPlanetDataByVehicleSn(vsn, conn, Now, "", False)
            ' Both states are read back as their own enum names, so unknown power and 重车 load are
            ' not mapped to other values.
            Assert.Equal({"未知", "重车"}, {back.IsPowerOn.ToString, back.IsLoadOn.ToString})
        End Using
    End Sub

    <Fact>
    Public Sub GetBestRoad_RanksMoreThanSixteenRoutesOfTripHistory()
        Dim m As New ClassHistoryRoadInfoManager
        Using conn = db.Open()
            ' Twenty routes with distances 100..119 and durations 2000 down to 860 in steps of 60,
            ' enough to pass the 16-item point where the sort changes method.
            For i As Integer = 0 To 19
                Assert.Equal(1, m.Insert(conn, New ClassHistoryRoadInfo With {.roadName = "r" & i, .departure = "杭州", .destination = "宁波",
                    .distance = 100 + i, .duration = 2000 - i * 60}))
            Next
            m.Insert(conn, New ClassHistoryRoadInfo With {.roadName = "short", .departure = "杭州", .destination = "宁波", .distance = 50, .duration = 1})
            Dim hqa = GetBestRoad(conn, "杭州", "宁波", EnumZenriRenCategoryType.未知, m)
            ' The "short" route is in none of the picks; 109 is the tenth of the twenty distances
            ' in ascending order.
            Assert.Equal({119.0, 100.0, 109.0}, {hqa.distanceLongest.distance, hqa.distanceLeast.distance, hqa.advise.distance})
            ' 2000 - 19*60 = 860 seconds, the duration of r19.
            Assert.Equal({2000, 2000 - 19 * 60}, {hqa.timeLongest.duration, hqa.timeLeast.duration})

            Dim other As EnumZenriRenCategoryType = CType(1, EnumZenriRenCategoryType)
            m.Insert(conn, New ClassHistoryRoadInfo With {.roadName = "long", .departure = "杭州", .destination = "宁波", .distance = 100, .category_type = 1})
            m.Insert(conn, New ClassHistoryRoadInfo With {.roadName = "chosen", .departure = "杭州", .destination = "宁波", .distance = 40, .category_type = 1, .isBest = 1})
            ' Only category 1 routes count here; the one flagged isBest is advised, and the
            ' shortest and longest picks are both "long" though "chosen" is shorter.
            hqa = GetBestRoad(conn, "杭州", "宁波", other, m)
            Assert.Equal({"chosen", "long", "long"}, {hqa.advise.roadName, hqa.distanceLeast.roadName, hqa.distanceLongest.roadName})

            ' A pair with no stored routes gives Nothing.
            Assert.Null(GetBestRoad(conn, "杭州", "上海", EnumZenriRenCategoryType.未知, m))
        End Using
        ' Past 16 items the framework's sort needs a true three-way comparer.
        Assert.Equal({1, 20}, {Min(Enumerable.Range(1, 20).Reverse.ToArray), Max(Enumerable.Range(1, 20).ToArray)})
    End Sub

    <Fact>
    Public Sub GetAddr_FillsEveryReportRowFromTheAddressTable()
        Dim am As New ClassAddrManager
        Dim cs As String = db.Sql.ConnectionString
        Dim a As String = "西湖区文三路", b As String = "上城区解放路"

        ' The address table maps (120.1, 30.2) to a and (120.2, 30.3) to b, as this first lookup
        ' shows.
        Dim trans = GetAddr(New List(Of ClassTransLog) From {New ClassTransLog With {.loadLng = 120.1D, .loadLat = 30.2D, .unloadLng = 120.2D, .unloadLat = 30.3D}}, am, cs)
        Assert.Equal({a, b}, {trans(0).loadSite, trans(0).unLoadSite})

        ' Exact, 30 m (found at jd 1), 300 m (jd 10 misses, jd 50 finds), 1 km (nothing) and no fix.
        Dim alerts = GetAddr(New List(Of ClassAlertMsg) From {
            New ClassAlertMsg With {.Longtitude = 120.1D, .Latitude = 30.2D},
            New ClassAlertMsg With {.Longtitude = 120.20003D, .Latitude = 30.3D},
            New ClassAlertMsg With {.Longtitude = 120.1D, .Latitude = 30.203D},
            New ClassAlertMsg With {.Longtitude = 120.11D, .Latitude = 30.2D},
            New ClassAlertMsg With {.Longtitude = 0D, .Latitude = 30.2D}}, am, cs)
        Assert.Equal({a, b, a, "", ""}, alerts.Select(Function(x) x.addr).ToArray)

        Dim taxi = GetAddr(New List(Of ClassTaxiRunningInfo) From {New ClassTaxiRunningInfo With {.startLng = 120.2D, .startLat = 30.3D, .endLng = 120.1D, .endLat = 30.2D}}, am, cs)
        Assert.Equal({b, a}, {taxi(0).startAddr, taxi(0).endAddr})
        ' The third point is 0.00001 degrees off b and still resolves to b.
        Dim daily = GetAddr(New List(Of ClassDailyReport) From {New ClassDailyReport With {.longititude = 120.1D, .latitude = 30.2D, .endLng = 120.2D, .endLat = 30.3D, .maxLng = 120.2D, .maxLat = 30.30001D}}, am, cs)
        Assert.Equal({a, b, b}, {daily(0).startAddr, daily(0).endAddr, daily(0).maxAddr})
        Assert.Equal(b, GetAddr(New List(Of ClassDriverWorkLog) From {New ClassDriverWorkLog With {.lng = 120.2D, .lat = 30.3D}}, am, cs)(0).addr)
        Dim five = GetAddr(New List(Of ClassZenrirenOnlineFiveDataReport) From {New ClassZenrirenOnlineFiveDataReport With {.beginLng = 120.1D, .beginLat = 30.2D, .curLng = 120.2D, .curlat = 30.3D}}, am, cs)
        Assert.Equal({a, b}, {five(0).beginAddr, five(0).currentAddr})
        ' For this type the address of PreExtendInfo's point is written into Tag.
        Assert.Equal(a, GetAddr(New List(Of ClassExtendInfoReport) From {New ClassExtendInfoReport With {.PreExtendInfo = New ClassSendMsg With {.MyRecLongtitude = 120.1, .MyRecLatitude = 30.2}}}, am, cs)(0).Tag)

        ' GetAddr copies the sequence into Vno; GetAddrVnoOri keeps Vno.
        Dim sm = GetAddr(New List(Of ClassSendMsg) From {New ClassSendMsg With {.MyRecLongtitude = 120.2, .MyRecLatitude = 30.3, .MySendInfoSeq = "浙A1", .Vno = "x"}}, am, cs)
        Assert.Equal({b, "浙A1"}, {sm(0).Tag, sm(0).Vno})
        Using conn = db.Open()
            ' Overload that takes an open connection gives the same result as the
            ' connection-string one.
            sm = GetAddr(New List(Of ClassSendMsg) From {New ClassSendMsg With {.MyRecLongtitude = 120.1, .MyRecLatitude = 30.2, .MySendInfoSeq = "浙A2", .Vno = "x"}}, am, conn)
            Assert.Equal({a, "浙A2"}, {sm(0).Tag, sm(0).Vno})
        End Using
        sm = GetAddrVnoOri(New List(Of ClassSendMsg) From {New ClassSendMsg With {.MyRecLongtitude = 120.1, .MyRecLatitude = 30.2, .MySendInfoSeq = "浙A3", .Vno = "x"}}, am, cs)
        Assert.Equal({a, "x"}, {sm(0).Tag, sm(0).Vno})
    End Sub

    <Fact>
    Public Sub GetAddr_PrefersAZoneThatHoldsThePointOverTheAddressTable()
        Dim zone As New MMLine With {.infoName = "中转库A", .DisplayContent = "煤",
            .Points = New List(Of MMapPoint) From {New MMapPoint(120.15, 30.25), New MMapPoint(120.25, 30.25), New MMapPoint(120.25, 30.35), New MMapPoint(120.15, 30.35)}}
        Dim rows = GetAddr(New List(Of ClassTransLogDetails) From {
            New ClassTransLogDetails With {.lng = 120.2D, .lat = 30.3D, .endLng = 120.1D, .endLat = 30.2D},
            New ClassTransLogDetails With {.lng = 120.1D, .lat = 30.2D, .endLng = 120.2D, .endLat = 30.3D}},
            New ClassAddrManager, db.Sql.ConnectionString, New List(Of MMLine) From {zone})
        ' A point inside the zone gets the zone's name, and the material comes from its
        ' DisplayContent; a point outside falls back to the address table.
        Assert.Equal({"中转库A", "西湖区文三路", "煤"}, {rows(0).zoneName, rows(0).endZoneName, rows(0).materialName})
        ' Here only the end point is in the zone, and materialName stays empty, so the material
        ' follows the start point.
        Assert.Equal({"西湖区文三路", "中转库A", ""}, {rows(1).zoneName, rows(1).endZoneName, rows(1).materialName})
        Using conn = db.Open()
            ' Zone lookup on an open connection; a point outside every zone still gets its address
            ' from the table.
            Dim one = GetAddrFromZone(New List(Of ClassTransLogDetails) From {New ClassTransLogDetails With {.lng = 120.1D, .lat = 30.2D}}, New List(Of MMLine) From {zone}, New ClassAddrManager, conn)
            Assert.Equal("西湖区文三路", one(0).zoneName)
        End Using
    End Sub

    <Fact>
    Public Sub VehicleRegistrations_ImportFromCsvIntoTheVehicleTable()
        Dim file As String = Path.Combine(Path.GetTempPath(), "vehicles" & Guid.NewGuid.ToString("N") & ".csv")
        ' Header plus four rows: two accepted, the last two rejected; the second row has a
        ' trailing space in its plate and several empty fields.
        IO.File.WriteAllText(file, String.Join(vbCrLf, {
            "车牌,SIM,颜色,车主,电话,类型,满载油耗,空载油耗,密码,终端,分组",
            "浙A12345,13800000001,蓝色,张三,13900000001,通用车,60,8.5,654321,T0001,一队",
            "浙B67890 ,,,李四,,货车,,,,T0002,二队",
            "浙C11111,1,红色,王五,1,通用车,abc,1,1,T0003,三队",
            "AB1,1,红色,赵六,1,通用车,1,1,1,T0004,四队"}), Encoding.UTF8)
        Dim unformat As String = ""
        Dim list As List(Of ClassVehicleInfo)
        Try
            list = GetVehicleRegInfoFromTxtFile(file, unformat, True)
        Finally
            ' The file is deleted even if parsing throws; the last assertion relies on it being
            ' gone.
            IO.File.Delete(file)
        End Try
        ' Each rejected line is appended to unformat prefixed with CRLF, in file order.
        Assert.Equal(vbCrLf & "浙C11111,1,红色,王五,1,通用车,abc,1,1,T0003,三队" & vbCrLf & "AB1,1,红色,赵六,1,通用车,1,1,1,T0004,四队", unformat)
        Assert.Equal(2, list.Count)
        Dim vm As New ClassVehicleInfoManager
        Using conn = db.Open()
            For Each vi In list
                Assert.Equal(1, vm.InsertVehicle(vi, conn))
            Next
            Dim v1 = vm.GetVehicleInfoFromDBByVno(conn, "浙A12345", False, 0)
            Assert.Equal({"T0001", "13800000001", "蓝色", "张三", "13900000001", "654321"}, {v1.TId, v1.SimNo, v1.CarColor, v1.Owner, v1.OwnerMobileTelephone, v1.QueryPwd})
            Assert.Equal({60D, 8.5D}, {v1.fullCostOil, v1.emptyCostOil})
            Dim v2 = vm.GetVehicleInfoFromDBByVno(conn, "浙B67890", False, 0)
            ' Empty fields were filled with defaults: colour 黑色, password 111111 and an empty SIM;
            ' the plate's trailing space was trimmed.
            Assert.Equal({"T0002", "", "黑色", "李四", "111111"}, {v2.TId, v2.SimNo, v2.CarColor, v2.Owner, v2.QueryPwd})
            ' Missing type and oil figures default to 通用车 and 1.
            Assert.Equal({EnumCarTypeCn.通用车, 1D, 1D}, {v2.VehicleType, v2.fullCostOil, v2.emptyCostOil})
        End Using
        Assert.Equal({"一队", "二队"}, list.Select(Function(v) v.groupName).ToArray)

        ' Without a terminal column the group is the tenth field; a missing file gives Nothing.
        Using sr As New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes("h" & vbCrLf & "浙D22222,1,,x,,,,,,五队")))
            ' The header line is skipped; with False there is no terminal column, so TId is empty
            ' and the tenth field is the group.
            Dim v = GetVehicleRegInfoFromStreamReader(sr, unformat, False).Single
            Assert.Equal({"浙D22222", "", "五队"}, {v.VehicleNO, v.TId, v.groupName})
        End Using
        unformat = "kept"
        ' The file no longer exists, so the call gives Nothing and leaves unformat unchanged.
        Assert.Null(GetVehicleRegInfoFromTxtFile(file, unformat, True))
        Assert.Equal("kept", unformat)
    End Sub

    <Fact>
    Public Sub UserInfoTree_NestsUsersUnderTheirOwnerSortedByName()
        Dim root As New ClassUserInfo With {.CenterSN = 1, .UserName = "admin", .LocalLevel = 0}
        Dim users As New List(Of ClassUserInfo) From {
            New ClassUserInfo With {.CenterSN = 2, .BelongsTo = 1, .UserName = "zeta", .LocalLevel = 1},
            New ClassUserInfo With {.CenterSN = 3, .BelongsTo = 1, .UserName = "alpha", .LocalLevel = 1},
            New ClassUserInfo With {.CenterSN = 4, .BelongsTo = 3, .UserName = "beta", .LocalLevel = 2},
            New ClassUserInfo With {.CenterSN = 5, .BelongsTo = 99, .UserName = "orphan", .LocalLevel = 1}}
        Using tv As New TreeView
            ' Only the root becomes a top node; Text is the user name and Name the CenterSN.
            UserInfoTree(tv, root, users)
            Assert.Equal(1, tv.Nodes.Count)
            Dim top = tv.Nodes(0)
            Assert.Equal({"admin", "1"}, {top.Text, top.Name})
            Assert.Equal({"alpha", "zeta"}, top.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
            ' Grandchildren nest under their owner; ToolTipText holds LocalLevel, 2 here.
            Assert.Equal({"beta", "4", "2"}, {top.Nodes(0).Nodes(0).Text, top.Nodes(0).Nodes(0).Name, top.Nodes(0).Nodes(0).ToolTipText})
            ' zeta has no children, and the user owned by the missing 99 appears nowhere in the
            ' tree.
            Assert.Equal(0, top.Nodes(1).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UserRights_EachRightIsGrantedOnlyWhenTheGrantorHoldsIt()
        Dim all As New ClassUserInfo
        ' Builds a grantor holding every right by setting each Boolean property to True.
        For Each p In GetType(ClassUserInfo).GetProperties.Where(Function(x) x.PropertyType Is GetType(Boolean))
            p.SetValue(all, True)
        Next
        Dim rights = [Enum].GetValues(GetType(EnumUserRightsList)).Cast(Of EnumUserRightsList).ToArray
        For Each r In rights
            Dim u As New ClassUserInfo
            ' Granting one right from a grantor holding all of them must set exactly that right.
            SetUserInfoRight(u, r.ToString, all, True)
            Dim held = rights.Where(Function(x)
                                        Dim b As Boolean = False
                                        ' GetRightsStr always returns the enum name and reports
                                        ' through b whether the user holds it.
                                        Assert.Equal(x.ToString, GetRightsStr(x, b, u))
                                        Return b
                                    End Function).ToArray
            Assert.Equal({r}, held)
            SetUserInfoRight(u, r.ToString, all, False)
            Dim denied As New ClassUserInfo
            ' A grantor without the right cannot grant it.
            SetUserInfoRight(denied, r.ToString, New ClassUserInfo, True)
            ' had starts True so the assertions show GetRightsStr actively clears it.
            Dim had As Boolean = True
            GetRightsStr(r, had, u)
            Assert.False(had)
            GetRightsStr(r, had, denied)
            Assert.False(had)
        Next
        ' An unknown right name raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() SetUserInfoRight(New ClassUserInfo, "nosuchright", all, True))
    End Sub
End Class
