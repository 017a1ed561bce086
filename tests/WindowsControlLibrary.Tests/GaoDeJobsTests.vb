Imports System.Net
Imports System.Net.Sockets
Imports WindowsControlLibrary.GaoDe

''' <summary>
''' Starts the AMapStub process once and shares it across every test in GaoDeJobsTests; xUnit
''' disposes the fixture after the class's last test, which ends the process.
''' </summary>
Public Class AMapFixture
    Implements IDisposable
    Public ReadOnly AMap As New StandInProcess("stubs/AMapStub/bin/Debug/net48/AMapStub.exe", "")

    Public Sub Dispose() Implements IDisposable.Dispose
        AMap.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test. The constructor therefore re-points gaoDeUrl at the
''' stub before every test, which undoes the dead port that
''' GetAddrWithTheStandInDownFailsAfterItsWait leaves behind.
''' </summary>
Public Class GaoDeJobsTests
    Implements IClassFixture(Of AMapFixture)

    Private Const Key As String = "test-key"

    Public Sub New(ByVal fixture As AMapFixture)
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & fixture.AMap.Port)
    End Sub

    <Fact>
    Public Sub GetAddrGivesTheNearestPlaceAndItsRoads()
        ' The assertions below pin the exact reply the stub gives for this point. A change in how
        ' GaoDeAddrResult is filled, or in the stub's data, shows up here.
        Dim r As GaoDeAddrResult = New ClassGetGaoDeAddrSync().GetAddr(Key, 108.948, 34.262, 0)
        Assert.True(r.success)
        Assert.Equal("OK", r.info)
        Assert.Equal("陕西省西安市碑林区西一路街道钟楼", r.regeocode.formatted_address)
        Assert.Equal("碑林区", r.regeocode.addressComponent.district)
        Assert.Equal("东大街", r.regeocode.addressComponent.streetNumber.street)
        Assert.Equal({"北大街", "东大街", "西大街"}, r.regeocode.roads.Select(Function(x) x.name).ToArray())
        ' The first road's ToString is compared with an exact text, so any change to its format
        ' fails this line.
        Assert.Equal("北大街东92.0米", r.regeocode.roads(0).ToString())
        Assert.Equal("钟楼", r.regeocode.pois(0).name)
        Assert.Equal("东大街", r.regeocode.roadinters(0).first_name)
    End Sub

    <Fact>
    Public Sub GetTipsGivesThePlacesWhoseNameHoldsTheWords()
        Dim r As ClassGaoDeTipsResult = New ClassGetGaoDeTipsSync().GetTips(Key, "钟楼")
        Assert.True(r.success)
        Assert.Equal(EnumAddrResult.有, r.status)
        Assert.Equal({"钟楼", "游8路(钟楼-大雁塔)"}, r.tips.Select(Function(t) t.name).ToArray())
        Assert.Equal(108.947, r.tips(0).lng)
        Assert.Equal(34.261, r.tips(0).lat)
        ' The second tip has no location text, yet it stays in the list, so tips without
        ' coordinates are not filtered out.
        Assert.Equal("", r.tips(1).location)
    End Sub

    <Fact>
    Public Sub GetTipsKeepsOnlyTheCityGiven()
        ' The third argument keeps only tips from that city, so "站" is narrowed to the one entry
        ' in 北京.
        Dim r As ClassGaoDeTipsResult = New ClassGetGaoDeTipsSync().GetTips(Key, "站", "北京")
        Assert.Equal({"北京站"}, r.tips.Select(Function(t) t.name).ToArray())
        Assert.Equal(116.427, r.tips(0).lng)
    End Sub

    <Fact>
    Public Sub GetTipsWithNoMatchGivesAnEmptyList()
        ' When nothing matches, the result is an empty list rather than Nothing, and status is
        ' still 有.
        Dim r As ClassGaoDeTipsResult = New ClassGetGaoDeTipsSync().GetTips(Key, "没有这个地方")
        Assert.True(r.success)
        Assert.Equal(EnumAddrResult.有, r.status)
        Assert.NotNull(r.tips)
        Assert.Empty(r.tips)
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesStatusNoneWithTheInfo()
        ' With no key, success is still True while status becomes 无. Callers must check status,
        ' not only success.
        Dim r As ClassGaoDeTipsResult = New ClassGetGaoDeTipsSync().GetTips("", "钟楼")
        Assert.True(r.success)
        Assert.Equal(EnumAddrResult.无, r.status)
        Assert.Equal("INVALID_USER_KEY", r.info)
    End Sub

    <Fact>
    Public Sub GetAddrWithTheStandInDownFailsAfterItsWait()
        Dim sync As New ClassGetGaoDeAddrSync()
        ' Proves this same instance works first, so the later failure comes only from the changed
        ' URL.
        Assert.True(sync.GetAddr(Key, 108.948, 34.262, 0).success)
        ' Port 0 lets the OS pick a free port. Stopping the listener leaves a port where nothing
        ' accepts connections.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim deadPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        SetLibrarySetting("gaoDeUrl", "http://127.0.0.1:" & deadPort)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim r As GaoDeAddrResult = sync.GetAddr(Key, 108.948, 34.262, 0)
        Assert.False(r.success)
        ' The client keeps waiting for roughly ten seconds before giving up, rather than failing
        ' at once.
        Assert.InRange(sw.ElapsedMilliseconds, 9500, 15000)
    End Sub
End Class
