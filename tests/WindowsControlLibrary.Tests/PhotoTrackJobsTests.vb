Imports System.Data.SqlClient
Imports System.Threading
Imports WindowsControlLibrary.GBPlatform

''' <summary>
''' xUnit shares one fixture across the test class. The SQL Server instance, seeded from
''' phototrack.sql, therefore lives for all of the class's tests and is disposed once afterwards.
''' </summary>
Public Class PhotoTrackJobsFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/phototrack.sql")

    ''' <summary>
    ''' Returns a connection that is already open. The caller owns it and disposes it with Using.
    ''' </summary>
    Public Function Open() As SqlConnection
        Dim c As New SqlConnection(Sql.ConnectionString)
        c.Open()
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

''' <summary>
''' Every test in this class uses the same database through the fixture, so rows a test inserts stay
''' there for the later tests.
''' </summary>
Public Class PhotoTrackJobsTests
    Implements IClassFixture(Of PhotoTrackJobsFixture)
    Private ReadOnly db As PhotoTrackJobsFixture

    Public Sub New(ByVal fixture As PhotoTrackJobsFixture)
        db = fixture
    End Sub

    <Fact>
    Public Sub Photos_InsertedRowsComeBackByDateAndCameraAndGoByTime()
        Dim pm As New ClassPhotoManager
        Using conn = db.Open()
            Dim t0 As Date = Now
            ' Stores a JPEG byte sequence for T0002. It is read back below with speed 42,
            ' MyRecInterval 3 and MyRemotePort 1.
            pm.InsertPhoto("T0002", {&HFF, &HD8, 1, &HFF, &HD9}, 113.65D, 34.76D, 42, 3, 2, conn, EnumMultiMediaType.图片, EnumGBMultiMediaFormatCode.JPEG, EnumGBMutiMediaEventCode.定时动作)
            ' Adds a one-byte photo (0x09) for vehicle 2, dated 20 seconds earlier, straight into
            ' this month's photos table.
            Using cmd As New SqlCommand("INSERT INTO " & GetTableName(Now, EnumTableName.photos, EnumTableStoreType.byMonth) & " (VehicleSN, SystemTime, photo, mmType, mmFormat, mmSource) VALUES (2, @t, 0x09, 0, 0, 0)", conn)
                cmd.Parameters.AddWithValue("@t", t0.AddSeconds(-20))
                cmd.ExecuteNonQuery()
            End Using
            ' Camera 99 returns rows from any camera. The earlier raw row comes first, so index 1
            ' is the JPEG.
            Dim any = pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 99, Nothing)
            Assert.Equal(2, any.Count)
            Dim p As ClassSendMsg = any(1)
            Assert.Equal({&HFF, &HD8, 1, &HFF, &HD9}, CType(p.Tag, Byte()))
            Assert.Equal("豫A10002 一车队 113.65 34.76 42 3 0 0 1", $"{p.Vno} {p.MyRemoteHostIP} {p.MyRecLongtitude:0.00} {p.MyRecLatitude:0.00} {p.MyRecSpeed} {p.MyRecInterval} {p.altitude} {p.MyRecAngel} {p.MyRemotePort}")
            ' Camera 0 selects only the raw row, and camera 3 selects only the JPEG.
            Assert.Equal({CByte(9)}, CType(pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 0, Nothing).Single.Tag, Byte()))
            Assert.Equal(3, pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 3, Nothing).Single.MyRecInterval)
            ' This overload returns the same two rows even though the start and end times are
            ' equal.
            Assert.Equal(2, pm.CmdGetPhotoDataByDate(conn, t0, t0, 99).Count)
            ' Deleting at the photo's time plus 900 ms still removes it. Plus 2 seconds matches
            ' nothing.
            Assert.Equal(1, pm.DeletePhotoByVsnSystemTime(db.Sql.ConnectionString, 2, p.MyRecDate.AddMilliseconds(900)))
            Assert.Equal(0, pm.DeletePhotoByVsnSystemTime(db.Sql.ConnectionString, 2, p.MyRecDate.AddSeconds(2)))
            Assert.Equal({CByte(9)}, CType(pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 99, Nothing).Single.Tag, Byte()))

            ' Vehicle 1's rows come from the seed script. Camera 99 gives the row with byte 3,
            ' camera 0 the row with byte 2, camera 1 a row with MyRecInterval 1, and camera 5
            ' gives Nothing.
            Assert.Equal({CByte(3)}, CType(pm.CmdGetLastPhotoData(1, conn, 99).Tag, Byte()))
            Assert.Equal({CByte(2)}, CType(pm.CmdGetLastPhotoData(1, conn, 0).Tag, Byte()))
            Assert.Equal(1, pm.CmdGetLastPhotoData(1, conn, 1).MyRecInterval)
            Assert.Null(pm.CmdGetLastPhotoData(1, conn, 5))
        End Using
    End Sub
    ''' <summary>
    ''' Holds the names of tables this instance has created. HashSet.Add returns False for a repeat,
    ''' so each table is created only once.
    ''' </summary>
    Private ReadOnly madeTables As New HashSet(Of String)

    ''' <summary>
    ''' Writes one identical GPS row into both the monthly and the daily table for time t. Only
    ''' table names longer than 12 characters are created here, and only on first use.
    ''' </summary>
    Private Sub Point(ByVal conn As SqlConnection, ByVal vsn As Integer, ByVal t As Date, ByVal speed As Integer, ByVal powerOn As Boolean)
        For Each tbl In {GetTableName(t, EnumTableName.planetdata, EnumTableStoreType.byMonth), GetTableName(t, EnumTableName.planetdata, EnumTableStoreType.byDaily)}
            If tbl.Length > 12 AndAlso madeTables.Add(tbl) Then MakeDayTable(conn, tbl)
            Using cmd As New SqlCommand("INSERT INTO " & tbl & " (VehicleSN, SystemTime, IsNavigation, PlanetTime, Longitude, Latitude, Speed, Direction, oil, BigLongitude, BigLatitude, mile, LoadedOn, PowerOn, temp, altitude, voltage) VALUES (@v, @t, 1, @t, 113.5, 34.5, @s, 90, 1, 113.51, 34.51, 2, 0, @p, 20, 100, 12)", conn)
                cmd.Parameters.AddWithValue("@v", vsn)
                cmd.Parameters.AddWithValue("@t", t)
                cmd.Parameters.AddWithValue("@s", speed)
                cmd.Parameters.AddWithValue("@p", powerOn)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Shared Sub MakeDayTable(ByVal conn As SqlConnection, ByVal tbl As String)
        ' The column set matches the INSERT in Point.
        Using cmd As New SqlCommand("CREATE TABLE " & tbl & " (VehicleSN int NOT NULL, SystemTime datetime NULL, IsNavigation bit NULL, PlanetTime datetime NULL, Longitude decimal(12, 6) NULL, Latitude decimal(12, 6) NULL, Speed tinyint NULL, Direction smallint NULL, AreaName nvarchar(500) NULL, oil real NULL, BigLongitude decimal(12, 6) NULL, BigLatitude decimal(12, 6) NULL, mile real NULL, LoadedOn bit NULL, PowerOn bit NULL, temp real NULL, altitude smallint NULL, voltage real NULL)", conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Renders a result as "terminal@MMdd-HHmm" items joined by commas, or "Nothing" for null, so
    ''' order and membership can be compared as one string.
    ''' </summary>
    Private Shared Function Times(ByVal l As IEnumerable(Of ClassSendMsg)) As String
        If l Is Nothing Then Return "Nothing"
        Return String.Join(",", l.Select(Function(m) $"{m.MyTerminalID}@{m.MyRecDate:MMdd-HHmm}"))
    End Function

    <Fact>
    Public Sub Tracks_RangesOverTwoMonthsOrDaysAndPointsAroundABaseTime()
        Dim pd As New ClassPlanetDataManager
        Dim cs As String = db.Sql.ConnectionString
        Dim m0 As Date = New Date(Now.Year, Now.Month, 1)
        Dim d1 As Date = m0.AddDays(-1)
        Dim today As Date = Now.Date
        Dim tick As TimeSpan = TimeSpan.FromTicks((Now - today).Ticks \ 4)
        Using conn = db.Open()
            ' Vehicle 1 is powered and moving at 22:00 and 23:00 on d1. At 01:00 on m0 it has
            ' speed 0 with power off, and at 02:00 it is moving with power off.
            Point(conn, 1, d1.AddHours(22), 30, True)
            Point(conn, 1, d1.AddHours(23), 30, True)
            Point(conn, 1, m0.AddHours(1), 0, False)
            Point(conn, 1, m0.AddHours(2), 30, False)
            Point(conn, 2, m0.AddHours(1.5), 30, True)
            Point(conn, 2, today + tick, 30, True)
            Point(conn, 2, today + tick + tick, 30, True)
            Point(conn, 2, today + tick + tick + tick, 30, True)
            ' Creates the daily table for the day after m0. No rows are written to it, so daily
            ' lookups meet an empty table there.
            For Each tbl In {GetTableName(m0.AddDays(1), EnumTableName.planetdata, EnumTableStoreType.byDaily)}
                If madeTables.Add(tbl) Then MakeDayTable(conn, tbl)
            Next
        End Using
        Dim f = Function(t As Date) t.ToString("MMdd-HHmm")
        Dim err As String = ""
        Dim expected As String = $"T0001@{f(d1.AddHours(22))},T0001@{f(d1.AddHours(23))},T0001@{f(m0.AddHours(1))},T0001@{f(m0.AddHours(2))}"
        For Each kind In {EnumTableStoreType.byMonth, EnumTableStoreType.byDaily}
            ' Both storage kinds return all four points across the two tables. With the first flag
            ' False, the zero-speed point at 01:00 is dropped. The terminal-list query merges both
            ' vehicles in time order.
            Assert.Equal(expected, Times(pd.GetPlanetDataByVehicleSn(1, cs, d1.AddHours(21), m0.AddHours(3), err, True, False, True, kind)))
            Assert.Equal($"T0001@{f(d1.AddHours(22))},T0001@{f(d1.AddHours(23))},T0001@{f(m0.AddHours(2))}", Times(pd.GetPlanetDataByVehicleSn(1, cs, d1.AddHours(21), m0.AddHours(3), err, False, False, True, kind)))
            Assert.Equal($"T0001@{f(d1.AddHours(22))},T0001@{f(d1.AddHours(23))},T0001@{f(m0.AddHours(1))},T0002@{f(m0.AddHours(1.5))},T0001@{f(m0.AddHours(2))}", Times(pd.GetPlanetDataByTidList("T0001,T0002", cs, d1.AddHours(21), m0.AddHours(3), err, True, False, True, kind)))
        Next
        ' Counts vehicle 1's four rows plus vehicle 2's one row in the range.
        Assert.Equal(5, pd.GetAllVehiclesPlanetdataInByCentersn(cs, d1.AddHours(21), m0.AddHours(3), EnumTableStoreType.byMonth).Count)

        Using conn = db.Open()
            ' With base m0 01:30 and byMonth, only the 01:00 row is returned. With byDaily and
            ' base on the next day, the empty table is passed over and m0's rows come back newest
            ' first.
            Assert.Equal($"T0001@{f(m0.AddHours(1))}", Times(pd.GetLastTopPlanetDataByTerminalid("T0001", conn, err, False, 2, m0.AddHours(1.5), False, EnumTableStoreType.byMonth)))
            Assert.Equal($"T0001@{f(m0.AddHours(2))},T0001@{f(m0.AddHours(1))}", Times(pd.GetLastTopPlanetDataByTerminalid("T0001", conn, err, False, 2, m0.AddDays(1).AddHours(12), False, EnumTableStoreType.byDaily)))
        End Using
        ' Returns the rows after the base time, oldest first. byDaily starting at d1 22:30 yields
        ' only d1 23:00. Starting one second after today + tick yields the next two points.
        Assert.Equal($"T0001@{f(m0.AddHours(1))},T0001@{f(m0.AddHours(2))}", Times(pd.GetTopPlanetDataByTerminalid("T0001", cs, err, False, 2, m0.AddHours(0.5), False, EnumTableStoreType.byMonth)))
        Assert.Equal($"T0001@{f(d1.AddHours(23))}", Times(pd.GetTopPlanetDataByTerminalid("T0001", cs, err, False, 2, d1.AddHours(22.5), False, EnumTableStoreType.byDaily)))
        Assert.Equal($"T0002@{f(today + tick + tick)},T0002@{f(today + tick + tick + tick)}", Times(pd.GetTopPlanetDataByTerminalid("T0002", cs, err, False, 2, today + tick + TimeSpan.FromSeconds(1), False, EnumTableStoreType.byDaily)))
        Assert.Equal($"T0002@{f(today + tick + tick + tick)}", Times({pd.GetLastValidPlanetDataByTerminalid("T0002", cs, err, False, EnumTableStoreType.byDaily)}))

        ' Each entry carries Vno, the seeded MySendInfoSeq and a row count in VehicleSN. Argument
        ' 1 counts 2 rows and 4 rows, while argument 2 covers only vehicle 1.
        Dim counts = Function(month As Integer) String.Join(",", pd.GetAllVehiclesPlanetdataCountInByCentersn(cs, month, "admin", EnumTableStoreType.byMonth).OrderBy(Function(m) m.Vno).Select(Function(m) $"{m.Vno} {m.MySendInfoSeq} {m.VehicleSN}"))
        Assert.Equal("豫A10001 13900000001 2,豫A10002 13900000002 4", counts(1))
        Assert.Equal("豫A10001 13900000001 2", counts(2))

        ' Power goes from on to off between d1 23:00 and m0 01:00. The first change is at 22:00
        ' and lasts until 01:00, which is 3 × 3600 = 10800 seconds. The next runs from 01:00 to
        ' 02:00, which is 3600 seconds.
        Dim acc = pd.GetAccChangeList(pd.GetPlanetDataByVehicleSn(1, cs, d1.AddHours(21), m0.AddHours(3), err, True, False, True, EnumTableStoreType.byMonth))
        Assert.Equal($"{f(d1.AddHours(22))} {3 * 3600},{f(m0.AddHours(1))} 3600", String.Join(",", acc.Select(Function(m) $"{f(m.MyRecDate)} {m.LastAccStateTime}")))
    End Sub
    <Fact>
    Public Sub Latest_ByTidVnoListsNearbyCentreAndUpdate()
        Dim pd As New ClassPlanetDataManager
        Dim cs As String = db.Sql.ConnectionString
        Using conn = db.Open()
            ' Vehicle 1 is dated now, and vehicle 2 is dated two days back.
            For Each row In {New Object() {1, Now, 113.5, 34.5}, New Object() {2, Now.AddDays(-2), 113.6, 34.6}}
                Using cmd As New SqlCommand("INSERT INTO PlanetData (VehicleSN, SystemTime, IsNavigation, PlanetTime, Longitude, Latitude, Speed, Direction, oil, BigLongitude, BigLatitude, mile, LoadedOn, PowerOn, temp, altitude, voltage) VALUES (@v, @t, 1, @t, @x, @y, 30, 90, 1, @x, @y, 2, 0, 1, 20, 100, 12)", conn)
                    cmd.Parameters.AddWithValue("@v", row(0))
                    cmd.Parameters.AddWithValue("@t", row(1))
                    cmd.Parameters.AddWithValue("@x", row(2))
                    cmd.Parameters.AddWithValue("@y", row(3))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim err As String = ""
        ' Renders each result as terminal/Vno/MySendInfoSeq/longitude, showing which fields each
        ' query fills.
        Dim show = Function(l As IEnumerable(Of ClassSendMsg)) If(l Is Nothing, "Nothing", String.Join(",", l.Select(Function(m) $"{m.MyTerminalID}/{m.Vno}/{m.MySendInfoSeq}/{m.MyRecLongtitude:0.00}")))
        ' This lookup fills only the terminal and the longitude.
        Assert.Equal("T0001///113.50", show({pd.GetLastPlanetdataByTid(cs, "T0001")}))
        Assert.Equal("T0001//13900000001/113.50,T0002//13900000002/113.60", show(pd.GetLastPlanetdataByTidLike(cs, 5, "T000%", True)))
        ' The partial ID "0002" finds T0002, and the partial plate numbers in the list work the
        ' same way.
        Assert.Equal("T0002/豫A10002/豫A10002/113.60", show({pd.GetLastPlanetDataByTerminalid("0002", cs, err, False)}))
        Assert.Equal("T0002/豫A10002/豫A10002/113.60", show({pd.GetLastPlanetDataByVehicleNo("豫A10002", cs, err, False)}))
        Assert.Equal("T0001/豫A10001/豫A10001/113.50,T0002/豫A10002/豫A10002/113.60", show(pd.GetLastPlanetDataByVehicleSnList("1,2", cs, err, False)))
        Assert.Equal("T0001/豫A10001/豫A10001/113.50,T0002/豫A10002/豫A10002/113.60", show(pd.GetLastPlanetDataByVnoList("10001,10002", cs, err, False)))
        ' Radius 1 around vehicle 1's exact position excludes vehicle 2, which is 0.1 away on each
        ' axis.
        Assert.Equal("/豫A10001/豫A10001/113.50", show(pd.GetNearbySMlist(cs, 113.5, 34.5, 1)))
        Assert.Equal("/豫A10001/豫A10001/113.50", show(pd.GetNearbySMlistForNetCall(cs, 113.5, 34.5, 1, True)))
        ' Moves vehicle 2's last point and reports 1 updated row. The lookups that follow return
        ' 114.25.
        Assert.Equal(1, pd.UpdateLastPlanetdataByVsn(cs, 114.25, 35.25, 2))
        Assert.Equal("T0002/豫A10002/豫A10002/114.25", show({pd.GetLastPlanetDataByVehicleSn(2, cs, Now, err, False)}))

        ' Vehicle 2, whose last point is two days old, and vehicle 3 are reported offline. Vehicle
        ' 1, with a current point, is online.
        Assert.Equal({"豫A10002", "豫A10003"}, pd.GetOfflineVehicleReportByCentersn(1, cs).Select(Function(v) v.VehicleNO).ToArray)
        Assert.Equal("T0001/豫A10001//113.50", show(pd.GetOnlineVehicleReportByCentersn(1, cs)))
        Assert.Equal("T0001/豫A10001/豫A10001/113.50,T0002/豫A10002/豫A10002/114.25", show(pd.GetLastPlanetDataByUsernameWithVno("admin", cs, err, False)))
        Assert.Equal("T0001/豫A10001/豫A10001/113.50,T0002/豫A10002/豫A10002/114.25", show(pd.GetLastPlanetDataByCentersnWithVnoNoVsn(1, cs, err, False)))
        ' This variant puts VehicleSN in MyTerminalID. The plain centre-number variant below fills
        ' no plate number.
        Assert.Equal("1/豫A10001/豫A10001/113.50,2/豫A10002/豫A10002/114.25", show(pd.GetLastPlanetDataByCentersnWithVno(1, cs, err, False)))
        Assert.Equal("1///113.50,2///114.25", show(pd.GetLastPlanetDataByCentersn(1, cs, err, False)))
    End Sub
End Class

Public Class PhotoPacketJobsTests
    Private Const Tid As String = "T0001"

    ''' <summary>
    ''' Feeds one packet for a fixed terminal, position, speed 30 and the current time. It returns
    ''' the bytes to send, or Nothing when the packet is rejected.
    ''' </summary>
    Private Shared Function Pack(ByVal pm As ClassPhotoManager, ByVal camera As Integer, ByVal no As Integer, ByVal data As Byte()) As Byte()
        Return pm.Add(Tid, camera, 1, no, data, EmptyFlag.Empty, Now, 113.5D, 34.25D, 30, EnumMultiMediaType.图片, EnumGBMultiMediaFormatCode.JPEG, EnumGBMutiMediaEventCode.平台下发指令)
    End Function

    <Fact>
    Public Sub PhotoPackets_WholePhotoIsReportedAndSendBytesCarryThePacket()
        Dim pm As New ClassPhotoManager
        Dim whole As New List(Of String)
        AddHandler pm.RecEntirePhotoData, Sub(o, c) whole.Add($"{c.Terminalid} {c.CameraNo} {BitConverter.ToString(c.GetPhotoData)}")
        Dim sent As Byte() = Pack(pm, 1, 1, {&HFF, &HD8, 1, 2})
        ' The layout is: a 15-byte zero-padded ASCII ID, then camera and the second argument as
        ' one byte each. Next come the packet number and the data length as little-endian UInt16
        ' values, the data, longitude and latitude as Single at offsets 25 and 29, speed as UInt16
        ' at 33, Date.ToBinary at 35, and finally three zero bytes.
        Assert.Equal(15 + 1 + 1 + 2 + 2 + 4 + 4 + 4 + 2 + 8 + 3, sent.Length)
        Assert.Equal("T0001", Text.Encoding.ASCII.GetString(sent, 0, 15).TrimEnd(ChrW(0)))
        Assert.Equal({CByte(1), CByte(1), CByte(1), CByte(0), CByte(4), CByte(0), CByte(&HFF), CByte(&HD8), CByte(1), CByte(2)}, sent.Skip(15).Take(10).ToArray)
        Assert.Equal(113.5F, BitConverter.ToSingle(sent, 25))
        Assert.Equal(34.25F, BitConverter.ToSingle(sent, 29))
        Assert.Equal(30, BitConverter.ToUInt16(sent, 33))
        Assert.InRange(Date.FromBinary(BitConverter.ToInt64(sent, 35)), Now.AddSeconds(-2), Now)
        Assert.Equal({CByte(0), CByte(0), CByte(0)}, sent.Skip(43).ToArray)
        Assert.Empty(whole)
        ' The duplicate packet 2 is counted once. Packet 3 ends with FF D9, so the assembled photo
        ' is reported once, and the camera entry is removed after that.
        Pack(pm, 1, 2, {3, 4})
        Pack(pm, 1, 2, {3, 4})
        Pack(pm, 1, 3, {5, &HFF, &HD9})
        Assert.Equal({"T0001 1 FF-D8-01-02-03-04-05-FF-D9"}, whole.ToArray)
        Assert.Equal(0, pm.GetCameraListCount)

        ' A first packet not starting with FF D8, or a later packet with no photo begun, returns
        ' Nothing and leaves nothing tracked.
        Assert.Null(Pack(pm, 2, 1, {0, 0, 0}))
        Assert.Null(Pack(pm, 2, 2, {3, 4}))
        Assert.Null(Pack(pm, 2, 1, {&HFF, 0, 1}))
        Assert.Null(Pack(pm, 2, 1, {0, &HD8, 1}))
        Assert.Equal(0, pm.GetCameraListCount)
    End Sub

    <Fact>
    Public Sub PhotoPackets_MissingPacketsAreAskedForThenReportedOrDroppedOnTime()
        Dim log As New List(Of String)
        Dim pm As New ClassPhotoManager(1000)
        ' The handlers run on the timer's thread, so every access to log takes the lock.
        AddHandler pm.NeedResendEvent, Sub(o, c)
                                           SyncLock log
                                               log.Add($"resend {c.CameraNo} {c.Tag}")
                                           End SyncLock
                                       End Sub
        AddHandler pm.RecEntirePhotoData, Sub(o, c)
                                              SyncLock log
                                                  log.Add($"photo {c.CameraNo} {BitConverter.ToString(c.GetPhotoData)}")
                                              End SyncLock
                                          End Sub
        AddHandler pm.RecDataError, Sub(o, c)
                                        SyncLock log
                                            log.Add($"error {c.CameraNo}")
                                        End SyncLock
                                    End Sub
        Dim pmNow As New ClassPhotoManager
        Dim asked As New List(Of String)
        AddHandler pmNow.NeedResendEvent, Sub(o, c) asked.Add($"resend {c.CameraNo} {c.Tag}")

        Pack(pm, 1, 1, {&HFF, &HD8, 1})
        Pack(pm, 1, 2, {2})
        Pack(pm, 2, 1, {&HFF, &HD8, 1})
        Pack(pm, 2, 3, {&HFF, &HD9})
        Pack(pm, 3, 1, {&HFF, &HD8, 1})
        Pack(pm, 3, 3, {&HFF, &HD9})
        Pack(pmNow, 4, 1, {&HFF, &HD8, 1})
        Pack(pmNow, 4, 2, {2})
        ' For camera 4 after packet 2, one check asks for packet 3. An untracked camera asks for
        ' nothing, and camera 4 stays tracked.
        pmNow.CheckResendPhoto(Tid, 4, 0)
        pmNow.CheckResendPhoto(Tid, 9, 0)

        Dim has = Function(s As String)
                      SyncLock log
                          Return log.Contains(s)
                      End SyncLock
                  End Function
        Dim sw As Stopwatch = Stopwatch.StartNew
        Try
        ' Waits up to 5 seconds for the request for camera 3's packet 2, then supplies it.
        While Not has("resend 3 2") AndAlso sw.Elapsed.TotalSeconds < 5
            Thread.Sleep(50)
        End While
        Pack(pm, 3, 2, {2})
        ' Camera 1's error is the last outcome expected, so it ends the wait, which has a
        ' 45-second ceiling.
        While Not has("error 1") AndAlso sw.Elapsed.TotalSeconds < 45
            Thread.Sleep(200)
        End While
        SyncLock log
            Assert.Equal({"resend 2 2", "resend 2 2", "resend 2 2", "resend 2 2", "photo 2 FF-D8-01-FF-D9"}, log.Where(Function(s) s.Contains(" 2 ")).ToArray)
            Assert.Equal({"resend 3 2", "photo 3 FF-D8-01-02-FF-D9"}, log.Where(Function(s) s.Contains(" 3 ")).ToArray)
            Assert.Equal({"photo 1 FF-D8-01-02", "error 1"}, log.Where(Function(s) s.EndsWith(" 1") OrElse s.StartsWith("photo 1")).ToArray)
        End SyncLock
        ' The error for camera 1 must arrive between 30 and 42 seconds after the start.
        Assert.InRange(sw.Elapsed.TotalSeconds, 30, 42)
        Assert.Equal(0, pm.GetCameraListCount)
        Assert.Equal({"resend 4 3"}, asked.ToArray)
        Assert.Equal(1, pmNow.GetCameraListCount)
        Finally
            ' Stops the private timerCheck timer through reflection, so it does not keep firing
            ' after the test ends.
            CType(GetType(ClassPhotoManager).GetProperty("timerCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(pm), Timers.Timer).Stop()
        End Try
    End Sub
End Class
