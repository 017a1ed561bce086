Imports WindowsControlLibrary.Mapx

''' <summary>
''' One SQL Server process loaded with tangci.sql, shared by every test in BatchTangCiJobsTests and
''' killed when they finish.
''' </summary>
Public Class BatchTangCiJobsFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/tangci.sql")

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

Public Class BatchTangCiJobsTests
    Implements IClassFixture(Of BatchTangCiJobsFixture)
    ''' <summary>
    ''' A and B are about 10.7 km apart in a straight line (0.1° east and 0.05° north at 34.7° N),
    ''' which AssertTrip brackets as 10 to 12.
    ''' </summary>
    Private Const ALng As Double = 113.6, ALat As Double = 34.7, BLng As Double = 113.7, BLat As Double = 34.75
    Private Shared ReadOnly T0 As Date = #12/1/2026 8:00:00 AM#
    Private ReadOnly tc As ClassBatchTangCi
    Private ReadOnly vi As New ClassVehicleInfo With {.VehicleNO = "豫A12345"}

    Public Sub New(ByVal fixture As BatchTangCiJobsFixture)
        tc = New ClassBatchTangCi(fixture.Sql.ConnectionString, New ClassAddrManager)
    End Sub

    ''' <summary>
    ''' Date of reading i; with the default 30 s step, At(39) is 19.5 minutes after T0.
    ''' </summary>
    Private Shared Function At(ByVal i As Integer, Optional ByVal stepSeconds As Integer = 30) As Date
        Return T0.AddSeconds(stepSeconds * i)
    End Function

    ''' <summary>
    ''' One loaded run, a reading every stepSeconds: 0-3 empty at A, 4-6 loading (10, 20, 30 t), n moving
    ''' readings A to B at 30 t, two loaded at B, then 满载 while tipping (15 t, 1 t) and three empty.
    ''' </summary>
    Private Shared Function Run(ByVal n As Integer, Optional ByVal flat As Boolean = False, Optional ByVal stepSeconds As Integer = 30) As List(Of ClassSendMsg)
        ' Run(30) makes 44 readings: 7-36 moving, 37-38 loaded at B, 39-40 满载 and 41-43 empty,
        ' which is where the indexes 39 and 41 in the trip checks come from.
        Dim list As New List(Of ClassSendMsg)
        Dim add = Sub(lng As Double, lat As Double, speed As Single, weight As Double, state As EnumLoadOnState)
                      ' Each date comes from the list's current size, so readings are one step
                      ' apart; flat sets every weight to 30000.
                      list.Add(New ClassSendMsg With {.MyTerminalID = "T1", .MyRecDate = At(list.Count, stepSeconds), .MyRecLongtitude = lng, .MyRecLatitude = lat,
                          .MyRecSpeed = speed, .weight = If(flat, 30000, weight), .IsLoadOn = state, .IsValideGpsInfo = EnumIsValideGps.高精度})
                  End Sub
        For i = 1 To 4 : add(ALng, ALat, 0, 1000, EnumLoadOnState.反转) : Next
        For Each w In {10000, 20000, 30000} : add(ALng, ALat, 0, w, EnumLoadOnState.反转) : Next
        ' Evenly spaced points that end exactly on B, at speed 40 and full weight.
        For i = 1 To n : add(ALng + (BLng - ALng) * i / n, ALat + (BLat - ALat) * i / n, 40, 30000, EnumLoadOnState.反转) : Next
        For i = 1 To 2 : add(BLng, BLat, 0, 30000, EnumLoadOnState.反转) : Next
        For Each w In {15000, 1000} : add(BLng, BLat, 0, w, EnumLoadOnState.满载) : Next
        For i = 1 To 3 : add(BLng, BLat, 0, 1000, EnumLoadOnState.反转) : Next
        Return list
    End Function

    ''' <summary>A square zone of about 200 m around the point as GetAddr sees it (shifted to GCJ-02).</summary>
    Private Shared Function Zone(ByVal name As String, ByVal lng As Double, ByVal lat As Double) As MMLine
        ' CorrectLngLat shifts lng and lat to GCJ-02, so the square surrounds the point where the
        ' address lookup will place the reading.
        ModuleMapx.CorrectLngLat(EnumIsGoogleMap.cGCJ02, lng, lat)
        ' 0.002° on each side is roughly 220 m of latitude, giving a square about 440 m tall.
        Dim d = 0.002
        Return New MMLine With {.infoName = name, .DisplayContent = "煤",
            .Points = New List(Of MMapPoint) From {New MMapPoint(lng - d, lat - d), New MMapPoint(lng + d, lat - d), New MMapPoint(lng + d, lat + d), New MMapPoint(lng - d, lat + d)}}
    End Function

    Private Shared Sub AssertTrip(ByVal t As ClassTransLog, ByVal load As Integer, ByVal unload As Integer, ByVal loadSite As String, ByVal unloadSite As String)
        ' Load and unload are given as reading indexes and turned into dates with At.
        Assert.Equal({At(load), At(unload)}, {t.loadDate, t.unloadDate})
        Assert.Equal({loadSite, unloadSite}, {t.loadSite, t.unLoadSite})
        Assert.Equal("豫A12345", t.vehicleNo)
        Assert.InRange(t.distance, 10D, 12D)
    End Sub

    <Fact>
    Public Sub NoAlertSet_OneLoadedRunIsOneTripBetweenTheZones_FlatWeightNone()
        Dim zones = New List(Of MMLine) From {Zone("A区", ALng, ALat), Zone("B区", BLng, BLat)}
        Dim trips = tc.BatchZoneAlertNoAlertSet(vi, Run(30), zones)
        ' Load is dated at reading 5, the 20 t one, and unload at 39, the first 满载 reading.
        AssertTrip(trips.Single, 5, 39, "A区", "B区")
        Assert.Equal(30D, trips.Single.weight)
        Assert.Equal("煤", trips.Single.logDetails.Single.materialName)
        ' The same run with a constant weight produces no trip.
        Assert.Empty(tc.BatchZoneAlertNoAlertSet(vi, Run(30, True), zones))
    End Sub

    <Fact>
    Public Sub WithLoadOn_ReversedRunClosedByShortFullLoadIsOneTrip_FlatWeightNone()
        Dim trips = tc.BatchZoneAlertWithLoadOn(vi, Run(30), New List(Of MMLine))
        ' This trip starts at reading 4, the first loading reading; with no zones passed, the site
        ' names are not zone names.
        AssertTrip(trips.Single, 4, 39, "A矿", "B港")
        Assert.InRange(trips.Single.weight, 29D, 30D)
        Assert.Empty(tc.BatchZoneAlertWithLoadOn(vi, Run(30, True), New List(Of MMLine)))
    End Sub

    <Fact>
    Public Sub WithLoadOnSingle_HeaviestReversedGroupIsOneTrip()
        Dim trips = tc.BatchZoneAlertWithLoadOnSingle(vi, Run(30), New List(Of MMLine))
        Dim t = trips.Single
        ' This variant ends at reading 41, the first empty reading after tipping, and keeps the
        ' exact A and B coordinates.
        AssertTrip(t, 4, 41, "A矿", "B港")
        Assert.Equal(30D, t.weight)
        Assert.Equal({CDec(ALng), CDec(ALat), CDec(BLng), CDec(BLat)}, {t.loadLng, t.loadLat, t.unloadLng, t.unloadLat})
    End Sub

    <Fact>
    Public Sub ShortRuns_30SecondMinimumFromWeight_600FromLoadState()
        ' With n = 3, reading 5 to the first 满载 reading 12 is seven steps: 35 s at 5 s steps makes
        ' a trip, 28 s at 4 s steps does not, against the 30 s minimum.
        Assert.Single(tc.BatchZoneAlertNoAlertSet(vi, Run(3, False, 5), New List(Of MMLine)))
        Assert.Empty(tc.BatchZoneAlertNoAlertSet(vi, Run(3, False, 4), New List(Of MMLine)))
        Assert.Single(tc.BatchZoneAlertNoAlertSet(vi, Run(10), New List(Of MMLine)))
        ' With Run(10), reading 4 to the first 满载 reading 19 is 15 × 30 = 450 s, under the 600 s
        ' minimum, so there is no trip.
        Assert.Empty(tc.BatchZoneAlertWithLoadOn(vi, Run(10), New List(Of MMLine)))
    End Sub

    <Fact>
    Public Sub WithLoadOn_LowPrecisionFixesDroppedOnlyUnderTenPercent()
        Dim readings = Run(30)
        Dim stray = Sub(i As Integer)
                        readings(i).IsValideGpsInfo = EnumIsValideGps.有定位
                        readings(i).MyRecLongtitude = 114.5
                    End Sub
        ' One low-precision fix far east at 114.5 among 44 readings is dropped, so the distance
        ' stays between 10 and 12.
        stray(20)
        Assert.InRange(tc.BatchZoneAlertWithLoadOn(vi, readings, New List(Of MMLine)).Single.distance, 10D, 12D)
        readings = Run(30)
        ' Five such fixes, over a tenth of the readings, are kept, and the detour pushes the
        ' distance past 100.
        For i = 15 To 19 : stray(i) : Next
        Assert.InRange(tc.BatchZoneAlertWithLoadOn(vi, readings, New List(Of MMLine)).Single.distance, 100D, 1000D)
    End Sub

    <Fact>
    Public Sub SameUnloadDateCutFirstThenContainedTripsDropped()
        Dim trip = Function(a As Integer, b As Integer) New ClassTransLog With {.loadDate = At(a), .unloadDate = At(b)}
        Dim list = New List(Of ClassTransLog) From {trip(0, 120), trip(60, 120), trip(80, 100)}
        ' Works in place: the first trip shared its 120 unload time with the second, so its unload
        ' is cut back to the second trip's load at 60.
        tc.BatchSameUloadDate(list)
        Assert.Equal(At(60), list(0).unloadDate)
        Assert.Equal({At(60), At(120)}, {list(1).loadDate, list(1).unloadDate})
        ' Trip 80-100 lies inside trip 60-120 and is dropped; the two trimmed trips remain.
        Dim kept = tc.BatchTimeContains(list)
        Assert.Equal({list(0), list(1)}, kept)
        ' Two identical trips each contain the other, so both are dropped.
        Assert.Empty(tc.BatchTimeContains(New List(Of ClassTransLog) From {trip(0, 10), trip(0, 10)}))
    End Sub

    <Fact>
    Public Sub LoadOnChangeAndItsDuration()
        Dim readings = Run(2)
        ' Run(2) is 反转 at readings 0-10, 满载 at 11-12 and 反转 again at 13-15, so the state changes
        ' at 11 and 13 and never after 13.
        Assert.Equal(11, tc.GetLoadOnChange(readings, 0))
        Assert.Equal(13, tc.GetLoadOnChange(readings, 11))
        Assert.Equal(-1, tc.GetLoadOnChange(readings, 13))
        ' 330 is 11 readings × 30 s until the change at 11, and 60 is two readings from 11 to 13;
        ' from 14 there is no further change, so the time is 0.
        Assert.Equal(330, tc.GetLoadOnContinueTime(readings, 0))
        Assert.Equal(60, tc.GetLoadOnContinueTime(readings, 11))
        Assert.Equal(0, tc.GetLoadOnContinueTime(readings, 14))
    End Sub

    <Fact>
    Public Sub ZoneStates_LatestPerTerminalAndZone()
        ' A later Add for the same terminal and zone replaces the earlier state; a pair never
        ' added returns Nothing.
        Dim m As New ClassZoneAlertStateManager
        m.Add("T1", "A区", EnumZoneState.入区域)
        m.Add("T1", "B区", EnumZoneState.入区域)
        m.Add("T1", "A区", EnumZoneState.出区域)
        m.Add("T2", "A区", EnumZoneState.入区域)
        Assert.Equal(EnumZoneState.出区域, m.GetZoneAlertState("T1", "A区", "test").ZoneState)
        Assert.Equal(EnumZoneState.入区域, m.GetZoneAlertState("T1", "B区", "test").ZoneState)
        Assert.Equal({"T2", "A区"}, {m.GetZoneAlertState("T2", "A区", "test").Tid, m.GetZoneAlertState("T2", "A区", "test").ZoneName})
        Assert.Null(m.GetZoneAlertState("T2", "B区", "test"))
        Assert.Null(m.GetZoneAlertState("T9", "A区", "test"))
    End Sub
End Class
