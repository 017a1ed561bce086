Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

''' <summary>
''' Drives the heartbeat, highway-block, forwarding-queue and LED managers against loopback sockets
''' or separately started processes, timing what reaches the far side.
''' </summary>
Public Class HeartHighWayLedJobsTests

    ''' <summary>A loopback listener whose accepted sockets play the peer.</summary>
    Private Class Peer
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the OS assign a free port, which Port reads back after Start.
        ''' </summary>
        Public ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            Listener.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(Listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>Connects a TITCP to this peer and returns the peer's side.</summary>
        Public Function Connect(ByVal itcp As TITCP) As Socket
            ' The TITCP connects first and the pending connection waits in the listener's backlog,
            ' so the Accept that follows finds it.
            itcp.Connect("127.0.0.1", Port)
            Return Accept()
        End Function

        Public Function Accept() As Socket
            ' Waits at most 5 s for the connection. The 200 ms ReceiveTimeout keeps a blocking
            ' Receive from hanging the test.
            Dim t = Listener.AcceptSocketAsync()
            Assert.True(t.Wait(5000))
            t.Result.ReceiveTimeout = 200
            Return t.Result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class

    ''' <summary>Everything the socket receives within the given time.</summary>
    Private Shared Function ReadFor(ByVal s As Socket, ByVal ms As Integer) As Byte()
        ' Returns an empty array when nothing arrives. Each Poll waits up to 50 ms (50000 µs), so
        ' the call can run slightly past ms. A Receive of 0 bytes means the peer closed, and it
        ' stops early.
        Dim all As New List(Of Byte)
        Dim buf(4095) As Byte
        Dim limit = Now.AddMilliseconds(ms)
        While Now < limit
            If s.Poll(50000, SelectMode.SelectRead) Then
                Dim n = s.Receive(buf)
                If n = 0 Then Exit While
                all.AddRange(buf.Take(n))
            End If
        End While
        Return all.ToArray
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        ' Checks every 50 ms until the deadline, then once more, so a condition that turns true at
        ' the very end still counts.
        Dim limit = Now.AddSeconds(seconds)
        While Now < limit
            If condition() Then Return True
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub Heartbeat_SendsEachIntervalFromTheFirstIntervalUntilDisposed()
        Using p As New Peer
            Dim itcp As New TITCP("heart")
            Dim s = p.Connect(itcp)
            ' Interval 400 ms.
            Dim hm As New ClassHeartManager(itcp, New ClassHeart With {.Name = "gw1", .ConnectType = EnumConnectType.网关}, 400)
            ' Silence during the first 250 ms shows no beat is sent when the manager is created.
            Assert.Empty(ReadFor(s, 250))
            ' The window from 250 to 1250 ms holds beats due at 400, 800 and maybe 1200 ms. That
            ' is why 2 or 3 are allowed, and the anchored regex rejects any other bytes.
            Dim beats = Encoding.ASCII.GetString(ReadFor(s, 1000))
            Assert.Matches("^(cmdhrt,0,gw1;){2,3}$", beats)
            hm.Dispose()
            ' Drains any beat already in flight when Dispose ran. The following 700 ms, longer
            ' than one interval, must then be silent.
            ReadFor(s, 100)
            Assert.Empty(ReadFor(s, 700))
            itcp.Close()
            s.Close()
        End Using
    End Sub

    <Fact>
    Public Sub HighWay_BatchGetRaisesAllBlocksOnceAndStoresThem()
        Using sql = StandInProcess.SqlServer(), hw As New StandInProcess("stubs/HighWayStub/bin/Debug/net48/HighWayStub.exe", "stubs/HighWayStub/highway_data.json")
            SetLibrarySetting("highWayUrl", "http://127.0.0.1:" & hw.Port)
            Dim m As New ClassHighWayBlockInfoManager(sql.ConnectionString)
            Dim raised As New List(Of Tuple(Of Object, List(Of ClassHighWayBlockDetailInfo)))
            ' The event may be raised on another thread, so adds go through the lock.
            AddHandler m.recHighWayTotalDetailInfo, Sub(o, l, js)
                                                        SyncLock raised
                                                            raised.Add(Tuple.Create(o, l))
                                                        End SyncLock
                                                    End Sub
            m.BatchGetHighWayInfo()
            ' Fetching is started in the background; the test polls up to 15 s for the event, then
            ' up to 5 s for the stored rows.
            Assert.True(WaitFor(Function() raised.Count > 0, 15))
            Dim stored As List(Of ClassHighWayBlockDetailInfo) = Nothing
            Assert.True(WaitFor(Function()
                                    stored = m.GetLastInfo(sql.ConnectionString)
                                    Return stored IsNot Nothing
                                End Function, 5))
            ' One batch raises the event exactly once, carrying all blocks together.
            Assert.Single(raised)
            Dim summary As List(Of ClassHighWayBlockInfo) = raised(0).Item1
            ' The summary lists all three blocks, while the details and the stored rows hold only
            ' B1 and B3.
            Assert.Equal({"B1", "B2", "B3"}, summary.Select(Function(b) b.block_id))
            Dim details = raised(0).Item2
            ' InvariantCulture keeps the decimal point of lng and lat the same on any machine.
            Assert.Equal({"B1 G60 施工 120.15 30.28 2026-12-01 08:30", "B3 G25 大雾 118.78 32.04 2026-12-03 10:15"},
                         details.Select(Function(d) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3} {4} {5:yyyy-MM-dd HH:mm}", d.block_id, d.road_code, d.block_reason, d.lng, d.lat, d.StartTimeDate)))
            Assert.Equal({"B1", "B3"}, stored.Select(Function(d) d.block_id))
        End Using
    End Sub

    <Fact>
    Public Sub Forwarding_QueueSavedWhileDownReachesThePeerInOrderOnceConnected()
        Using p As New Peer
            ' No connection exists, so the three messages stay queued. SaveSendQueue persists them
            ' and a second manager reads them back, the way a restart would.
            Dim first As New ClassDataTransitManagerSingleServer(False)
            For Each m In {"m1;", "m2;", "m3;"}
                first.SendData("T1", m)
            Next
            first.SaveSendQueue()

            Dim second As New ClassDataTransitManagerSingleServer(False)
            second.ReadSendQueue()
            Dim client As New ClassTcpClientAsync
            second.Init(client)
            Dim started = Now
            client.Connect("127.0.0.1", p.Port)
            Dim s = p.Accept()
            Dim got As New StringBuilder
            Dim arrivals As New List(Of Double)
            ' Reads in 100 ms slices until the nine characters "m1;m2;m3;" arrive or 8 s pass,
            ' noting the time of each non-empty read.
            While got.Length < 9 AndAlso Now < started.AddSeconds(8)
                Dim b = ReadFor(s, 100)
                If b.Length > 0 Then
                    got.Append(Encoding.ASCII.GetString(b))
                    arrivals.Add((Now - started).TotalSeconds)
                End If
            End While
            Assert.Equal("m1;m2;m3;", got.ToString)
            Assert.Equal(3, arrivals.Count)
            ' Three separate arrivals spread 1.5–3 s from first to last mean the queued messages
            ' are paced, not sent in one burst.
            Assert.InRange(arrivals(2) - arrivals(0), 1.5, 3)
            ' Once the queue is drained, a new message goes out within 300 ms.
            second.SendData("T1", "m4;")
            Assert.Equal("m4;", Encoding.ASCII.GetString(ReadFor(s, 300)))
            client.Itcp.Close()
            s.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Connects a new LED server to the peer and appends the peer's socket to peerSide in the same
    ''' order. Each tid gets the plate "浙A" &amp; tid, which the Ex message carries.
    ''' </summary>
    Private Shared Function LedServer(ByVal p As Peer, ByVal peerSide As List(Of Socket), ByVal ParamArray tids() As String) As ClassLedServer
        Dim ls As New ClassLedServer With {.ItcpLed = New TITCP("led")}
        peerSide.Add(p.Connect(ls.ItcpLed))
        For Each tid In tids
            ls.TerminalList.Add(New ClassVehicleInfo With {.TId = tid, .VehicleNO = "浙A" & tid})
        Next
        Return ls
    End Function

    <Fact>
    Public Sub Led_EachSendReachesEveryServerHoldingTheTidOnce()
        Using p As New Peer
            Dim peers As New List(Of Socket)
            Dim m As New ClassLedServerManager
            ' Server 0 holds T1 and T2, server 1 holds T1, server 2 holds T2. A send for T1 must
            ' reach servers 0 and 1 exactly once and server 2 never.
            m.Add(LedServer(p, peers, "T1", "T2"))
            m.Add(LedServer(p, peers, "T1"))
            m.Add(LedServer(p, peers, "T2"))
            Dim x As New ClassLedXml
            m.SendVehicleChangeStateToLedServer(x, False, "T1", True, "")
            m.SendVehicleChangeStateExToLedServer(x, False, "T1", False, "")
            m.SendDownLoadDataToLedServer(x, "T1", False, New Byte() {&H7E, 1, 2}, "")
            ' GBK bytes, each message wrapped in $$…&&. True gives STATE 1, False gives 0, and the
            ' byte data is written as hex text "7E0102".
            Dim expected = Encoding.GetEncoding("GBK").GetBytes("$$<CHANGEOFSTATE_INFO><TId>T1</TId><STATE>1</STATE></CHANGEOFSTATE_INFO>&&" &
                "$$<CHANGEOFSTATE_INFOEx><TId>T1</TId><VehicleNO>浙AT1</VehicleNO><STATE>0</STATE></CHANGEOFSTATE_INFOEx>&&" &
                "$$<LedDownLoadData><TId>T1</TId><DATA>7E0102</DATA></LedDownLoadData>&&")
            Dim got = peers.Select(Function(s) ReadFor(s, 500)).ToList
            ' Bytes are compared exactly, so a duplicated or reordered message fails.
            Assert.Equal(expected, got(0))
            Assert.Equal(got(0), got(1))
            Assert.Empty(got(2))
            For Each ls In m.GetLEDServerList
                ls.ItcpLed.Close()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Example: with ledSplit24, "41 42 26 26 24 24 43 44" becomes "41 42 26 26" and "24 24 43 44".
    ''' With ledSplit7E, a trailing "7E 44 45" that has no closing 7E is still raised as a frame.
    ''' </summary>
    <Theory>
    <InlineData(EnumLedSplitType.ledSplit24, "41 42 26 26 24 24 43 44", "41 42 26 26|24 24 43 44")>
    <InlineData(EnumLedSplitType.ledSplit24, "24 24 41 26 26 24 24 42 26 26 24 24 43", "24 24 41 26 26|24 24 42 26 26|24 24 43")>
    <InlineData(EnumLedSplitType.ledSplit7E, "7E 41 7E 7E 42 7E", "7E 41 7E|7E 42 7E")>
    <InlineData(EnumLedSplitType.ledSplit7E, "7E 41 42 7E 7E 43 7E 7E 44 45", "7E 41 42 7E|7E 43 7E|7E 44 45")>
    Public Sub Led_GetSplitRaisesTheFramesInOrder(ByVal kind As EnumLedSplitType, ByVal stream As String, ByVal frames As String)
        Dim m As New ClassLedServerManager
        Dim found As New List(Of Byte())
        AddHandler m.FoundSplit, Sub(o, b) found.Add(b)
        ' Turns the space-separated hex text into bytes. The next line renders the raised frames
        ' back as hex joined by '|'.
        m.GetSplit(stream.Split(" "c).Select(Function(h) Convert.ToByte(h, 16)).ToArray, "T1", kind)
        Assert.Equal(frames, String.Join("|", found.Select(Function(b) BitConverter.ToString(b).Replace("-", " "))))
    End Sub

    <Fact>
    Public Sub Led_IdleServersAreDropped()
        Using p As New Peer
            Dim peers As New List(Of Socket)
            Dim m As New ClassLedServerManager
            Dim idle = LedServer(p, peers, "T1")
            ' A LastEventTime six minutes old marks this server as idle.
            idle.LastEventTime = Now.AddMinutes(-6)
            m.Add(idle)
            Dim fresh = LedServer(p, peers, "T2")
            m.Add(fresh)
            ' Reads the non-public timer through reflection and shortens it to 100 ms, so the idle
            ' check runs within the 5 s wait.
            Dim timer As Timers.Timer = GetType(ClassLedServerManager).GetProperty("TimerForLedServerLogin", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m)
            timer.Interval = 100
            Assert.True(WaitFor(Function() m.GetLEDServerList.Count = 1, 5))
            Assert.Same(fresh, m.GetLEDServerList(0))
            ' Dropping the server also closes its connection.
            Assert.False(idle.ItcpLed.Connected)
            fresh.ItcpLed.Close()
        End Using
    End Sub
End Class
