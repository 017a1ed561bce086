Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports WindowsControlLibrary.GBPlatform

' The test plays the superior platform on loopback: the lower platform's main link connects to it, and it
' connects to the lower platform's slave-link listener. As host it hands each read of either link to BatchRecMsg.
Public Class GBPlatformLinkJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Every frame the test builds carries this value at header offset 10, and the manager is
    ''' constructed with it, so the login request read back in ConnectAndLogIn must carry the same
    ''' value.
    ''' </summary>
    Private Const CenterId As UInteger = 20001UI
    Private Const Plate As String = "豫A12345"
    Private Const VideoPlatformId As String = "41010012345"
    ''' <summary>
    ''' Each string in the frames goes through GBK, so a Chinese character takes two bytes. For
    ''' example, the e-waybill text {"货":"水泥30吨"} has 9 ASCII characters and 4 Chinese ones, which
    ''' gives 9 + 4×2 = 17 bytes.
    ''' </summary>
    Private Shared ReadOnly Gbk As Encoding = Encoding.GetEncoding("GBK")
    ''' <summary>
    ''' Both listeners bind loopback port 0, so the OS picks a free port and the constructor reads
    ''' the real port back from LocalEndpoint.
    ''' </summary>
    Private ReadOnly mainSrv As TcpListener
    Private ReadOnly slaveSrv As TcpListener
    ''' <summary>
    ''' The name given here comes back as the last argument of BatchRecMsg in Down.
    ''' </summary>
    Private ReadOnly mainLink As New TITCP("main")
    Private ReadOnly slaveLink As New TITCP("slave")
    ''' <summary>
    ''' These are the superior's ends of the two connections. The test writes downward frames on
    ''' them and reads the lower platform's upward frames from them.
    ''' </summary>
    Private ReadOnly supMain As Socket
    Private ReadOnly supSlave As Socket
    ''' <summary>
    ''' The table is keyed by the string that ToSendMsg and the register message also receive. The
    ''' base-info test answers a query for Plate only because this entry exists.
    ''' </summary>
    Private ReadOnly vehicles As New Hashtable
    Private ReadOnly mgr As New ClassGBUPFLinkManager(CenterId, 0UI)
    ''' <summary>
    ''' Frame increments this before each use, so the first frame the test sends has serial 1 and
    ''' later frames count up from there.
    ''' </summary>
    Private serial As UInteger = 0

    Public Sub New()
        mainSrv = New TcpListener(IPAddress.Loopback, 0)
        mainSrv.Start()
        ' The main link dials out as the lower platform's client. AcceptSocket then returns the
        ' superior's end of that connection.
        mainLink.Connect("127.0.0.1", CType(mainSrv.LocalEndpoint, IPEndPoint).Port)
        supMain = mainSrv.AcceptSocket()
        slaveSrv = New TcpListener(IPAddress.Loopback, 0)
        slaveSrv.Start()
        ' The slave link runs the other way: the superior dials, and the accepted socket is handed
        ' to slaveLink as its Socket.
        supSlave = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        supSlave.Connect(IPAddress.Loopback, CType(slaveSrv.LocalEndpoint, IPEndPoint).Port)
        slaveLink.Socket = slaveSrv.AcceptSocket()
        ' A 3-second receive timeout applies to all four ends. A reply that never comes then makes
        ' Receive throw and the test fail, instead of blocking forever.
        For Each s In New Socket() {supMain, supSlave, mainLink.Socket, slaveLink.Socket}
            s.ReceiveTimeout = 3000
        Next
        vehicles("13900000001") = New ClassVehicleInfo With {.VehicleNO = Plate, .CarColor = "2", .CarModel = "11", .Yzbm = "410100",
            .Vsn = 77, .GongSi = "郑州客运", .Owner = "张三", .OwnerId = "410100199001011234", .OwnerMobileTelephone = "13800000000"}
        mgr.Init(mainLink, slaveLink, 0UI, New ClassUserInfo, vehicles, VideoPlatformId, "127.0.0.1", 7000, False)
        ' The daily code is fired by the test itself, so the 23:00 timer can't send one in the middle of a test.
        StopTimer(GetField(mgr, "generatePwdTimer"), "checkTimer")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The manager's timer is stopped before the links close, so no timed send runs against
        ' sockets that are being torn down.
        StopTimer(mgr, "myTimerValue")
        mainLink.Close()
        slaveLink.Close()
        supMain.Close()
        supSlave.Close()
        mainSrv.Stop()
        slaveSrv.Stop()
    End Sub

    Private Shared Function GetField(ByVal o As Object, ByVal name As String) As Object
        ' The underscore name is tried first because a VB WithEvents or auto-property member keeps
        ' its value in a backing field called "_" plus the name. If neither name exists, f stays
        ' Nothing and GetValue throws, which fails the test.
        Dim f As FieldInfo = o.GetType.GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance)
        If f Is Nothing Then f = o.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        Return f.GetValue(o)
    End Function

    Private Shared Sub StopTimer(ByVal o As Object, ByVal name As String)
        ' The cast throws if the field holds anything other than a System.Timers.Timer.
        CType(GetField(o, name), System.Timers.Timer).Stop()
    End Sub

    ''' <summary>
    ''' PFrame holds one upward frame after unescaping. Body is everything between the 22-byte
    ''' header and the 2 CRC bytes.
    ''' </summary>
    Private Class PFrame
        Public Raw As Byte()
        Public Length As UInteger
        Public MsgId As Integer
        Public CenterId As UInteger
        Public Body As Byte()
        Public Function Plate() As String
            ' Vehicle bodies start with a 21-byte NUL-padded plate, then a colour byte at 21, the
            ' sub-type word at 22–23, a 4-byte data length at 24–27, and the data from 28 on.
            Return Gbk.GetString(Body, 0, 21).TrimEnd(ChrW(0))
        End Function
        Public Function SubType() As Integer
            Return Body(22) * 256 + Body(23)
        End Function
        Public Function SubData() As Byte()
            ' The declared sub-data length must equal what is left of the body. A register body of
            ' 89 bytes, for example, must declare 61.
            Dim n As Integer = CInt(DWv(Body, 24))
            Assert.Equal(Body.Length - 28, n)
            Return Body.Skip(28).ToArray
        End Function
    End Class

    Private Shared Function QW(ByVal v As Long) As Byte()
        ' The value is written high 32 bits first, then low 32 bits, so 3600 becomes 00 00 00 00
        ' 00 00 0E 10.
        Return DWordBytes(v >> 32).Concat(DWordBytes(v And &HFFFFFFFFL)).ToArray
    End Function

    Private Shared Function DWv(ByVal b() As Byte, ByVal i As Integer) As UInteger
        ' This reads four bytes big-endian at offset i. For example, {0, 0, 4, 210} gives 4×256 +
        ' 210 = 1234.
        Return CUInt((CLng(b(i)) << 24) Or (CLng(b(i + 1)) << 16) Or (CLng(b(i + 2)) << 8) Or b(i + 3))
    End Function

    Private Shared Function Str(ByVal s As String, ByVal len As Integer) As Byte()
        ' The result is a fixed-width field: GBK bytes, NUL-padded up to len and cut off at len.
        ' "138-0013-8000" in 20 bytes is 13 text bytes followed by 7 zeros.
        Dim r(len - 1) As Byte
        Dim b() As Byte = Gbk.GetBytes(s)
        Array.Copy(b, r, Math.Min(len, b.Length))
        Return r
    End Function

    Private Shared Function Crc(ByVal data As IEnumerable(Of Byte)) As Integer
        ' This is CRC-16 with polynomial 0x1021, start value 0xFFFF, processed MSB first and with
        ' no final XOR. Frame and Up both run it over the unescaped bytes from the length field to
        ' the end of the body.
        Dim c As Integer = &HFFFF
        For Each b In data
            c = c Xor (CInt(b) << 8)
            For j As Integer = 0 To 7
                c = If((c And &H8000) <> 0, ((c << 1) Xor &H1021) And &HFFFF, (c << 1) And &HFFFF)
            Next
        Next
        Return c
    End Function

    ' JT/T 809-2011 5.3: key = IA1 * (key Mod M1) + IC1 in 32 bits, each byte XOR the key's bits 20-27.
    Private Shared Function StdEncrypt(ByVal key As UInteger, ByVal b() As Byte) As Byte()
        ' A zero key is stepped from 1 instead. Frame only calls this with a non-zero key, so that
        ' case does not arise from Frame.
        Dim k As ULong = If(key = 0UI, 1UL, CULng(key))
        Dim r(b.Length - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            ' The step is done in ULong and masked back to 32 bits, so it wraps like 32-bit
            ' arithmetic without overflowing. Because every byte uses a newly stepped key, equal
            ' plaintext bytes at different positions encrypt differently.
            k = (CULng(ClassLibraryGB.ModulePublic.IA1) * (k Mod ClassLibraryGB.ModulePublic.M1) + ClassLibraryGB.ModulePublic.IC1) And &HFFFFFFFFUL
            ' Each byte is XORed with bits 20–27 of the key, which means applying the same key a
            ' second time restores the input.
            r(i) = b(i) Xor CByte((k >> 20) And &HFFUL)
        Next
        Return r
    End Function

    Private Function Frame(ByVal msgId As Integer, ByVal body() As Byte, Optional ByVal key As UInteger = 0UI) As Byte()
        ' The serial is taken before the frame is built, so a frame that is built but never sent
        ' still uses up a number.
        serial += 1UI
        Dim b() As Byte = If(key <> 0UI, StdEncrypt(key, body), body)
        ' The length field is 26 + body: head 1, length 4, serial 4, message id 2, centre id 4,
        ' version 3, encryption flag 1, key 4, CRC 2 and tail 1. A 46-byte login body, for
        ' example, gives 72.
        Dim data As New List(Of Byte)(CatBytes(DWordBytes(26 + b.Length), DWordBytes(serial), WordBytes(msgId), DWordBytes(CenterId), {1, 0, 0}, {CByte(If(key <> 0UI, 1, 0))}, DWordBytes(key), b))
        ' The CRC covers the unescaped header and body. It is appended before escaping, so its own
        ' bytes get escaped too.
        data.AddRange(WordBytes(Crc(data)))
        Dim r As New List(Of Byte) From {&H5B}
        For Each x In data
            ' Only the bytes between the head and tail markers are escaped. 0x5B becomes 5A 01,
            ' 0x5A becomes 5A 02, 0x5D becomes 5E 01 and 0x5E becomes 5E 02, so the 0x5B and 0x5D
            ' added outside this loop are the only bare markers in the frame.
            Select Case x
                Case &H5B : r.Add(&H5A) : r.Add(1)
                Case &H5A : r.Add(&H5A) : r.Add(2)
                Case &H5D : r.Add(&H5E) : r.Add(1)
                Case &H5E : r.Add(&H5E) : r.Add(2)
                Case Else : r.Add(x)
            End Select
        Next
        r.Add(&H5D)
        Return r.ToArray
    End Function

    Private Shared Function VehBody(ByVal subType As Integer, ByVal data() As Byte, Optional ByVal plateNo As String = Plate) As Byte()
        ' The colour byte is always 2. The default plate is the one registered in the vehicle
        ' table, so messages built without a plate argument match a known vehicle.
        Return CatBytes(Str(plateNo, 21), {2}, WordBytes(subType), DWordBytes(data.Length), data)
    End Function

    Private Shared Function Gnss(ByVal lng As Double, ByVal lat As Double, Optional ByVal state As Long = 3) As Byte()
        ' A fix is 36 bytes: a fixed eight-byte prefix, then longitude and latitude in millionths
        ' of a degree (113.65 gives 113650000), two speed words, a mileage dword, direction and
        ' altitude words, the state dword and a final dword.
        Return CatBytes({0, 15, 12, 7, 234, 17, 30, 5}, DWordBytes(CLng(lng * 1000000.0)), DWordBytes(CLng(lat * 1000000.0)), WordBytes(60), WordBytes(58), DWordBytes(1234), WordBytes(90), WordBytes(110), DWordBytes(state), DWordBytes(0))
    End Function

    ' The superior writes on its socket; the host reads the lower platform's side and hands each read to BatchRecMsg.
    Private Sub Down(ByVal sup As Socket, ByVal link As TITCP, ByVal transit As Boolean, ParamArray reads()() As Byte)
        ' Each array is one write, and exactly that many bytes are read back before a single
        ' BatchRecMsg call. Two frames joined in one array, or half a frame, therefore reach the
        ' manager as one read, which lets the framing test control read boundaries.
        For Each r In reads
            sup.Send(r)
            Dim buf(r.Length - 1) As Byte
            Dim got As Integer = 0
            ' Receive may return fewer bytes than asked for, so the loop keeps reading until the
            ' whole array has arrived.
            While got < buf.Length
                got += link.Socket.Receive(buf, got, buf.Length - got, SocketFlags.None)
            End While
            mgr.BatchRecMsg(buf, link, transit, link.Name)
        Next
    End Sub

    Private Sub Down(ByVal sup As Socket, ByVal link As TITCP, ParamArray reads()() As Byte)
        ' The transit flag is False here, so the manager handles the message itself instead of
        ' forwarding it.
        Down(sup, link, False, reads)
    End Sub

    Private Shared Function Up(ByVal sup As Socket) As PFrame
        ' Reading one byte at a time stops exactly at the tail marker. The next frame's bytes are
        ' then left on the socket for the next Up call.
        Dim raw As New List(Of Byte)
        Dim one(0) As Byte
        Do
            If sup.Receive(one) = 0 Then Throw New IOException("closed")
            ' Bytes before the first 0x5B are dropped, so a stray byte between frames cannot start
            ' a frame.
            If raw.Count = 0 AndAlso one(0) <> &H5B Then Continue Do
            raw.Add(one(0))
        Loop Until one(0) = &H5D
        Dim data As New List(Of Byte)
        For i As Integer = 1 To raw.Count - 2
            ' A bare 0x5B inside the frame means a head marker escaped the manager's escaping.
            Assert.NotEqual(CByte(&H5B), raw(i))
            If raw(i) = &H5A OrElse raw(i) = &H5E Then
                ' 5A 01 gives 0x5B and 5E 01 gives 0x5D. Any other second byte after 5A or 5E is
                ' read as 0x5A or 0x5E itself, and the second byte is skipped.
                data.Add(If(raw(i) = &H5A, If(raw(i + 1) = 1, CByte(&H5B), CByte(&H5A)), If(raw(i + 1) = 1, CByte(&H5D), CByte(&H5E))))
                i += 1
            Else
                data.Add(raw(i))
            End If
        Next
        Dim b() As Byte = data.ToArray
        ' The last two unescaped bytes must be the big-endian CRC of everything before them.
        Assert.Equal(Crc(b.Take(b.Length - 2)), b(b.Length - 2) * 256 + b(b.Length - 1))
        ' The header offsets are: length at 0, serial at 4, message id at 8, centre id at 10,
        ' version at 14, encryption flag at 17 and key at 18. Body is taken from 22 and stops
        ' before the 2 CRC bytes.
        Dim f As New PFrame With {.Raw = raw.ToArray, .Length = DWv(b, 0), .MsgId = b(8) * 256 + b(9), .CenterId = DWv(b, 10),
            .Body = b.Skip(22).Take(b.Length - 24).ToArray}
        ' The length field counts the head and tail markers as well, which is why it is 2 more
        ' than the unescaped bytes.
        Assert.Equal(CUInt(b.Length + 2), f.Length)
        ' Version 1.0.0 with a zero encryption flag: every upward frame the tests read must be
        ' unencrypted.
        Assert.Equal(New Byte() {1, 0, 0, 0}, b.Skip(14).Take(4).ToArray)
        Return f
    End Function

    Private Shared Function UpSub(ByVal sup As Socket, ByVal msgId As Integer, ByVal subType As Integer) As PFrame
        Dim f As PFrame = Up(sup)
        Assert.Equal(msgId, f.MsgId)
        Assert.Equal(subType, f.SubType)
        Return f
    End Function

    ' --- link ---

    Private Sub ConnectAndLogIn(ByVal verifyCode As UInteger)
        ' The login request body is 46 bytes: user id 4, password 8, NUL-padded IP 32 and port 2.
        ' With 26 bytes of framing that gives the asserted length of 72.
        mgr.Batch_Send_UP_Connect_Req(1234UI, "pw123456", "127.0.0.1", 9000US, mainLink, False)
        Dim req As PFrame = Up(supMain)
        Assert.Equal(&H1001, req.MsgId)
        Assert.Equal(72UI, req.Length)
        Assert.Equal(CenterId, req.CenterId)
        Assert.Equal(1234UI, DWv(req.Body, 0))
        Assert.Equal("pw123456", Gbk.GetString(req.Body, 4, 8))
        Assert.Equal("127.0.0.1", Gbk.GetString(req.Body, 12, 32).TrimEnd(ChrW(0)))
        Assert.Equal(9000, req.Body(44) * 256 + req.Body(45))
        ' The reply body is a result byte 0 followed by the verify code the manager must keep. The
        ' slave-link tests then check that this code is the one it accepts.
        Down(supMain, mainLink, Frame(&H1002, CatBytes({0}, DWordBytes(verifyCode))))
    End Sub

    ''' <summary>
    ''' A slave-link login whose code is one off is answered with 1 and reported as a verify-code
    ''' error. The kept code is answered with 0. Message 0x9005 is answered with an empty 0x9006,
    ''' and after SetProperty the main link sends 0x1005 at least twice within the receive timeout.
    ''' </summary>
    <Fact>
    Public Sub Link_LogsInKeepsTheVerifyCodeAnswersLinkTestsAndSendsItsOwn()
        Dim results As New List(Of EnumGBDownPlatformConnectRsp)
        AddHandler mgr.RecDOWN_CONNECT_REQ, Sub(s, mc, r) results.Add(r)
        ConnectAndLogIn(&H1020304UI)
        Down(supSlave, slaveLink, Frame(&H9001, DWordBytes(&H1020305)))
        Dim rsp As PFrame = Up(supSlave)
        Assert.Equal(&H9002, rsp.MsgId)
        Assert.Equal(New Byte() {1}, rsp.Body)
        Down(supSlave, slaveLink, Frame(&H9001, DWordBytes(&H1020304)))
        rsp = Up(supSlave)
        Assert.Equal(&H9002, rsp.MsgId)
        Assert.Equal(New Byte() {0}, rsp.Body)
        Assert.Equal({EnumGBDownPlatformConnectRsp.VERIFYCODE错误, EnumGBDownPlatformConnectRsp.成功}, results.ToArray)
        Down(supSlave, slaveLink, Frame(&H9005, {}))
        Dim lt As PFrame = Up(supSlave)
        Assert.Equal(&H9006, lt.MsgId)
        Assert.Empty(lt.Body)
        mgr.SetProperty(mainLink, 100)
        Assert.Equal(&H1005, Up(supMain).MsgId)
        Assert.Equal(&H1005, Up(supMain).MsgId)
    End Sub

    ''' <summary>
    ''' The code is sent as a Long with bit 31 set. The manager must still treat it as equal to the
    ''' UInteger it kept at login.
    ''' </summary>
    <Fact>
    Public Sub Link_AVerifyCodeWithTheHighBitSetStillLogsIn()
        Dim results As New List(Of EnumGBDownPlatformConnectRsp)
        AddHandler mgr.RecDOWN_CONNECT_REQ, Sub(s, mc, r) results.Add(r)
        ConnectAndLogIn(&H8765ABCDUI)
        Down(supSlave, slaveLink, Frame(&H9001, DWordBytes(&H8765ABCDL)))
        Assert.Equal(New Byte() {0}, Up(supSlave).Body)
        Assert.Equal({EnumGBDownPlatformConnectRsp.成功}, results.ToArray)
    End Sub

    ' --- framing ---

    <Fact>
    Public Sub Framing_EscapesEachFlagByteAndSendsTheWholeFrameLength()
        ' Each flag byte is followed by a different marker byte, so each expected escape pair can
        ' only be found in one place: 5B,01 becomes 5A-01-01, 5A,02 becomes 5A-02-02, 5D,03
        ' becomes 5E-01-03, and the final 5E becomes 5E-02.
        Dim body() As Byte = {&H5B, 1, &H5A, 2, &H5D, 3, &H5E}
        mgr.BatchSendMsg(GBUpPlatFormDataType.UP_PLATFORM_MSG, body, mainLink, mgr.SendUpSerialNo)
        Dim f As PFrame = Up(supMain)
        Assert.Equal(body, f.Body)
        Dim hex As String = BitConverter.ToString(f.Raw)
        For Each esc In {"5A-01-01", "5A-02-02", "5E-01-03", "5E-02"}
            Assert.Contains(esc, hex)
        Next
        ' After this single send, the manager's upward serial counter reads 1.
        Assert.Equal(1UI, mgr.SendUpSerialNo)
    End Sub

    ''' <summary>
    ''' Two frames in one read raise two events. The first 30 bytes of a frame fall inside its
    ''' header and plate and raise nothing until the rest arrives. An encrypted frame is decrypted
    ''' by the manager before its position is parsed.
    ''' </summary>
    <Fact>
    Public Sub Framing_MergedSplitAndEncryptedReadsEachGiveTheirEvents()
        Dim got As New List(Of ClassGBPlatformGNSSData)
        AddHandler mgr.RecDOWN_EXG_MSG_CAR_LOCATION, Sub(s, mc, ex, g) got.Add(g)
        Dim f1 As Byte() = Frame(&H9200, VehBody(&H9202, Gnss(113.65, 34.76)))
        Dim f2 As Byte() = Frame(&H9200, VehBody(&H9202, Gnss(113.5, 34.5)))
        Down(supSlave, slaveLink, CatBytes(f1, f2))
        Assert.Equal(2, got.Count)
        Dim f3 As Byte() = Frame(&H9200, VehBody(&H9202, Gnss(113.25, 34.25)))
        Down(supSlave, slaveLink, f3.Take(30).ToArray)
        Assert.Equal(2, got.Count)
        Down(supSlave, slaveLink, f3.Skip(30).ToArray)
        Assert.Equal(3, got.Count)
        Assert.Equal(113.25, got(2).lng, 4)
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9202, Gnss(112.75, 33.75)), &H9ABCDEF0UI))
        Assert.Equal(4, got.Count)
        Assert.Equal(112.75, got(3).lng, 4)
        Assert.Equal(33.75, got(3).Lat, 4)
    End Sub

    <Fact>
    Public Sub Encrypt_TwiceIsTheIdentity()
        Dim data() As Byte = Gbk.GetBytes("平台间数据交换 0123")
        Dim copy() As Byte = CType(data.Clone, Byte())
        ' encrypt changes the array in place, which is why a clone is passed and compared with the
        ' untouched original.
        ClassLibraryGB.ModulePublic.encrypt(&H9ABCDEF0UI, copy)
        Assert.NotEqual(data, copy)
        ClassLibraryGB.ModulePublic.encrypt(&H9ABCDEF0UI, copy)
        Assert.Equal(data, copy)
    End Sub

    ' --- positions ---

    <Fact>
    Public Sub Positions_LocationsHistoryExchangeRequestsDriverAndCarInfo()
        ' The reasons start at 99 so the assertions prove that the events actually set them.
        Dim loc As ClassGBPlatformGNSSData = Nothing
        Dim hist As List(Of ClassGBPlatformGNSSData) = Nothing
        Dim startReason As EnumGBDownPlatformExgMsgReturnStartUPReason = 99
        Dim endReason As EnumGBDownPlatformExgMsgReturnEndReason = 99
        Dim bus As ClassGBPlatformBusVehicleInfo = Nothing
        AddHandler mgr.RecDOWN_EXG_MSG_CAR_LOCATION, Sub(s, mc, ex, g) loc = g
        AddHandler mgr.RecDOWN_EXG_MSG_HISTORY_ARCOSSAREA, Sub(s, mc, ex, l) hist = l
        AddHandler mgr.RecDOWN_EXG_MSG_RETURN_STARTUP, Sub(s, mc, ex, r) startReason = r
        AddHandler mgr.RecDOWN_EXG_MSG_RETURN_END, Sub(s, mc, ex, r) endReason = r
        AddHandler mgr.RecDOWN_EXG_MSG_CAR_INFOBus, Sub(s, mc, ex, b) bus = b

        ' The state has bit 31 set and must come back unchanged as a UInteger, not as a negative
        ' number.
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9202, Gnss(113.65, 34.76, &H80000003L))))
        Assert.Equal(113.65, loc.lng, 4)
        Assert.Equal(34.76, loc.Lat, 4)
        Assert.Equal(&H80000003UI, loc.VehicleState)
        Assert.Equal(New Date(2026, 12, 15, 17, 30, 5), loc.RecDate)
        Dim sm As ClassSendMsg = loc.ToSendMsg("13900000001", Plate)
        Assert.Equal(113.65, sm.MyRecLongtitude, 4)
        Assert.Equal(34.76, sm.MyRecLatitude, 4)
        Assert.Equal(Plate, sm.Vno)

        ' A history body is a count byte followed by that many 36-byte fixes. The count 2 here
        ' gives a list of two.
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9203, CatBytes({2}, Gnss(113.1, 34.1), Gnss(113.2, 34.2)))))
        Assert.Equal(2, hist.Count)
        Assert.Equal(113.2, hist(1).lng, 4)

        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9205, {1})))
        Assert.Equal(EnumGBDownPlatformExgMsgReturnStartUPReason.人工指定交换, startReason)
        ' Return start-up and return end are acknowledged on the slave link they came in on, not
        ' on the main link, and the acknowledgement carries no sub-data.
        Dim ack As PFrame = UpSub(supSlave, &H1200, &H1205)
        Assert.Equal(Plate, ack.Plate)
        Assert.Empty(ack.SubData)
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9206, {3})))
        Assert.Equal(EnumGBDownPlatformExgMsgReturnEndReason.车辆已经注销, endReason)
        UpSub(supSlave, &H1200, &H1206)

        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H920A, {})))
        ' The driver-info reply is built from the registered vehicle's record and is 276 bytes.
        ' The owner's name fills bytes 0–15 and the ID number fills bytes 16–35.
        Dim drv As Byte() = UpSub(supSlave, &H1200, &H120A).SubData
        Assert.Equal(276, drv.Length)
        Assert.Equal("张三", Gbk.GetString(drv, 0, 16).TrimEnd(ChrW(0)))
        Assert.Equal("410100199001011234", Gbk.GetString(drv, 16, 20).TrimEnd(ChrW(0)))

        ' The car-info body is a text of key=value pairs separated by semicolons. ToVehicleInfo
        ' copies seats into Yzbm, the argument into BelongsTo, and origin and destination into
        ' MemoInfo.
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9204, Gbk.GetBytes("经营权到期提醒=0;VIN号=豫A54321;Vehicle_Color=2;vehicle_mode=宇通ZK6120;OWERS_NAME=郑州客运;Owers_tel=0371-1234;Seats=45;Bus_Origin=郑州;Bus_Destination=洛阳;"))))
        Dim vi As ClassVehicleInfo = bus.ToVehicleInfo(5)
        Assert.Equal("豫A54321", vi.VehicleNO)
        Assert.Equal("宇通ZK6120", vi.CarModel)
        Assert.Equal("郑州客运", vi.Owner)
        Assert.Equal("45", vi.Yzbm)
        Assert.Equal(5, vi.BelongsTo)
        Assert.Contains("始发地:郑州 目的地:洛阳", vi.MemoInfo)
    End Sub

    ''' <summary>
    ''' The truck text has cargo and driver keys and the bus text has seats and a departure key.
    ''' Each raises only its own event, and the key written as Departure_ST:= still yields 08:30.
    ''' </summary>
    <Fact>
    Public Sub Positions_CarInfoOfATruckAndOfABusRaiseTheirOwnEvents()
        Dim buses As New List(Of ClassGBPlatformBusVehicleInfo)
        Dim trucks As New List(Of ClassGBPlatformTrackVehicleInfo)
        AddHandler mgr.RecDOWN_EXG_MSG_CAR_INFOBus, Sub(s, mc, ex, b) buses.Add(b)
        AddHandler mgr.RecDOWN_EXG_MSG_CAR_INFOTrack, Sub(s, mc, ex, t) trucks.Add(t)
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9204, Gbk.GetBytes("经营权到期提醒=1;VIN号=豫A99999;dg_type=3;cargo_name=汽油;cargo_tonnage=20;Driver_Info=张三:李四;"))))
        Down(supSlave, slaveLink, Frame(&H9200, VehBody(&H9204, Gbk.GetBytes("经营权到期提醒=0;VIN号=豫A54321;Seats=45;Departure_ST:=08:30;"))))
        Assert.Equal({"豫A99999"}, trucks.Select(Function(t) t.Vin))
        Assert.Equal({"汽油", "张三:李四"}, {trucks(0).Cargo_Name, trucks(0).Driver_Info})
        Assert.Equal("08:30", buses(0).Departure_ST)
        Assert.Equal({"豫A54321"}, buses.Select(Function(b) b.Vin))
        Assert.Equal("45", buses(0).ToVehicleInfo(1).Yzbm)
    End Sub

    <Fact>
    Public Sub Positions_UpExgSendersReachTheSuperior()
        ' lng and Lat are Singles, so 113.65F is not exact. This is why the longitude sent up is
        ' checked only within ±10 millionths.
        Dim g As New ClassGBPlatformGNSSData With {.RecDate = New Date(2026, 12, 15, 17, 30, 5), .lng = 113.65F, .Lat = 34.76F, .Vec1 = 60, .VehicleState = 3}
        mgr.Batch_Send_Up_Exg_Msg_Register(Plate, EnumCarColor.黑色, mainLink, "0001", "0002", "M1", "T000001", "13900000001", "410100")
        Dim reg As PFrame = UpSub(supMain, &H1200, &H1201)
        Assert.Equal(Plate, reg.Plate)
        ' The colour byte sent for black is 3.
        Assert.Equal(3, reg.Body(21))
        Dim rd As Byte() = reg.SubData
        Assert.Equal(61, rd.Length)
        ' The first 11 bytes of the register data hold the last argument followed by the first id.
        ' The 12 bytes at 49 hold the vehicle key padded with a leading zero.
        Assert.Equal("4101000001", Gbk.GetString(rd, 0, 11).TrimEnd(ChrW(0)))
        Assert.Equal("013900000001", Gbk.GetString(rd, 49, 12))
        mgr.Batch_Send_up_exg_msg_real_location(Plate, EnumCarColor.黑色, mainLink, g)
        Dim real As Byte() = UpSub(supMain, &H1200, &H1202).SubData
        ' The date given to g encodes to the same eight leading bytes that Gnss uses.
        Assert.Equal(Gnss(113.65, 34.76).Take(8), real.Take(8))
        Assert.InRange(DWv(real, 8), 113649990UI, 113650010UI)
        mgr.Batch_Send_up_exg_msg_history_location(Plate, EnumCarColor.黑色, mainLink, New List(Of ClassGBPlatformGNSSData) From {g, g})
        Dim his As Byte() = UpSub(supMain, &H1200, &H1203).SubData
        ' 1 count byte + 2 × 36-byte fixes = 73 bytes.
        Assert.Equal(73, his.Length)
        Assert.Equal(2, his(0))
        mgr.Batch_Send_UP_EXG_MSG_APPLY_HisGnssdata_Req(Plate, EnumCarColor.黑色, mainLink, New Date(2026, 12, 15, 8, 0, 0), New Date(2026, 12, 15, 9, 0, 0))
        Dim ap As Byte() = UpSub(supMain, &H1200, &H1209).SubData
        ' The request carries start and end as 8-byte times, so a one-hour span gives 3600.
        Assert.Equal(3600L, ClassLibraryGB.ModulePacket.GetLongFromByte(ap, 8) - ClassLibraryGB.ModulePacket.GetLongFromByte(ap, 0))
    End Sub

    <Fact>
    Public Sub Positions_AChineseEwaybillIsSentWithItsByteLength()
        mgr.Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL_ACK(Plate, EnumCarColor.黑色, mainLink, "{""货"":""水泥30吨""}")
        Dim wb As Byte() = UpSub(supMain, &H1200, &H120B).SubData
        ' The length prefix counts GBK bytes, not characters: 17 for this text, making the
        ' sub-data 4 + 17 = 21 bytes.
        Assert.Equal(17UI, DWv(wb, 0))
        Assert.Equal(21, wb.Length)
        Assert.Equal("{""货"":""水泥30吨""}", Gbk.GetString(wb, 4, 17))
    End Sub

    ' --- platform messages ---

    Private Shared Function PlatformMsg(ByVal subType As Integer, ByVal objectType As Byte, ByVal infoId As UInteger, ByVal text As String) As Byte()
        ' The data is object type 1 byte, object id 12 bytes, info id 4 bytes, text length 4 bytes
        ' and then the text. It is wrapped in the sub-type word and a data-length dword.
        Dim t() As Byte = Gbk.GetBytes(text)
        Dim d() As Byte = CatBytes({objectType}, Str("410100000001", 12), DWordBytes(infoId), DWordBytes(t.Length), t)
        Return CatBytes(WordBytes(subType), DWordBytes(d.Length), d)
    End Function

    ''' <summary>
    ''' The manager puts the text in MyRemoteHostIP and the info id in MyRemotePort. An info message
    ''' is acknowledged on the main link at once with its id. The post-query is not, since the first
    ''' main-link frame read is the info ack. Its answer is sent separately with 22 data bytes: 1 +
    ''' 12 + 4 + 4 + 1.
    ''' </summary>
    <Fact>
    Public Sub PlatformMsg_PostQueryAndInfoRaiseTheirEventsAndInfoIsAcked()
        Dim queries As New List(Of ClassSendMsg)
        Dim infos As New List(Of ClassSendMsg)
        Dim body As ClassGBPlatFormMsgBody = Nothing
        AddHandler mgr.RecDOWN_PLATFORM_MSG_POST_QUERY_REQ, Sub(s, mc, sm, pm)
                                                                 queries.Add(sm)
                                                                 body = pm
                                                             End Sub
        AddHandler mgr.RecDOWN_PLATFORM_MSG_INFO_REQ, Sub(s, mc, sm) infos.Add(sm)
        Down(supSlave, slaveLink, Frame(&H9300, PlatformMsg(&H9301, 1, 501UI, "查岗:请回答1+1")))
        Assert.Equal("查岗:请回答1+1", queries.Single.MyRemoteHostIP)
        Assert.Equal(501, queries(0).MyRemotePort)
        Assert.Equal("410100000001", body.ObjectID)
        Down(supSlave, slaveLink, Frame(&H9300, PlatformMsg(&H9302, 2, 502UI, "通知,明日检查")))
        ' The ASCII comma sent down comes back as a full-width comma in the event text.
        Assert.Equal("通知，明日检查", infos.Single.MyRemoteHostIP)
        Assert.Equal(502, infos(0).MyRemotePort)
        Dim ack As PFrame = Up(supMain)
        Assert.Equal(&H1300, ack.MsgId)
        Assert.Equal(CatBytes(WordBytes(&H1302), DWordBytes(4), DWordBytes(502)), ack.Body)

        mgr.Batch_Send_Up_PlatForm_Msg_Post_Query_Ack(mainLink, 501UI, "2", EnumGBUpPlatFormMsgPostQueryACKObjectType.当前连接的下级平台, "410100000001")
        Dim pq As PFrame = Up(supMain)
        Assert.Equal(&H1300, pq.MsgId)
        Assert.Equal(CatBytes(WordBytes(&H1301), DWordBytes(22), {1}, Str("410100000001", 12), DWordBytes(501), DWordBytes(1), Gbk.GetBytes("2")), pq.Body)
    End Sub

    ''' <summary>
    ''' Ids with bit 31 set reach MyRemotePort as positive Longs, and the info acknowledgement
    ''' carries 0xFFFFFFF0 unchanged.
    ''' </summary>
    <Fact>
    Public Sub PlatformMsg_IdsFrom0x80000000RaiseTheirEventsAndAreAckedWithThem()
        Dim got As New List(Of ClassSendMsg)
        AddHandler mgr.RecDOWN_PLATFORM_MSG_POST_QUERY_REQ, Sub(s, mc, sm, pm) got.Add(sm)
        AddHandler mgr.RecDOWN_PLATFORM_MSG_INFO_REQ, Sub(s, mc, sm) got.Add(sm)
        AddHandler mgr.RecDown_WARN_MSG_URGE_TODO_REQ, Sub(s, mc, sm, r) got.Add(sm)
        Down(supSlave, slaveLink, Frame(&H9300, PlatformMsg(&H9301, 1, &H80000201UI, "查岗")))
        Down(supSlave, slaveLink, Frame(&H9300, PlatformMsg(&H9302, 2, &HFFFFFFF0UI, "通知")))
        Assert.Equal(CatBytes(WordBytes(&H1302), DWordBytes(4), DWordBytes(&HFFFFFFF0L)), Up(supMain).Body)
        Dim t As Long = ClassLibraryGB.ModulePacket.ConvertDateToUtc(New Date(2026, 12, 15, 17, 0, 0))
        Down(supSlave, slaveLink, Frame(&H9400, VehBody(&H9401, CatBytes({1}, WordBytes(1), QW(t), DWordBytes(&H80000B02L), QW(t + 3600), {0}, Str("王五", 16), Str("029-6666", 20), Str("ww@example.com", 32)))))
        Assert.Equal({&H80000201L, &HFFFFFFF0L, &H80000B02L}, got.Select(Function(m) m.MyRemotePort))

        Dim msgId As UInteger, prio As EnumGBPlatformSuperVisionLevel, content As String = Nothing
        ' The text-info parser is called directly on sub-data whose message id has bit 31 set. It
        ' must return it as the full unsigned value.
        mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Text_Info_Req(CatBytes(DWordBytes(&H80000035L), {2}, DWordBytes(4), Gbk.GetBytes("停车")), slaveLink, msgId, prio, content)
        Assert.Equal({"80000035", "停车"}, {msgId.ToString("X"), content})
    End Sub

    ' --- alarms ---

    <Fact>
    Public Sub Alarms_UrgeTodoTipsAndExchangeCarryThePlateAndUpWarnSendersReachTheSuperior()
        Dim urge As New List(Of ClassSendMsg)
        Dim urgeReq As ClassGBPlatformAlermMsgREQ = Nothing
        Dim tips As New List(Of ClassSendMsg)
        Dim exg As New List(Of ClassSendMsg)
        AddHandler mgr.RecDown_WARN_MSG_URGE_TODO_REQ, Sub(s, mc, sm, r)
                                                           urge.Add(sm)
                                                           urgeReq = r
                                                       End Sub
        AddHandler mgr.RecDown_WARN_MSG_INFORM_TIPS, Sub(s, mc, sm) tips.Add(sm)
        AddHandler mgr.RecDown_WARN_MSG_EXG_INFORM, Sub(s, mc, sm) exg.Add(sm)
        Dim t As Long = ClassLibraryGB.ModulePacket.ConvertDateToUtc(New Date(2026, 12, 15, 17, 0, 0))
        ' The urge data carries supervision id 9001 between two 8-byte times. The assertions find
        ' it both in the event text and in MyRemotePort.
        Dim urgeData() As Byte = CatBytes({1}, WordBytes(1), QW(t), DWordBytes(9001), QW(t + 3600), {0}, Str("李四", 16), Str("0371-5555", 20), Str("ls@example.com", 32))
        Down(supSlave, slaveLink, Frame(&H9400, VehBody(&H9401, urgeData)))
        Assert.Contains("车牌号：" & Plate & "信息来源", urge.Single.MyRemoteHostIP)
        Assert.Contains("督办ID:9001", urge(0).MyRemoteHostIP)
        Assert.Equal(9001, urge(0).MyRemotePort)
        Assert.Equal(Plate, urgeReq.Vno)
        Assert.Equal("ls@example.com", urgeReq.supervisorEmail)
        Dim tip() As Byte = Gbk.GetBytes("前方拥堵")
        ' Alarm type words 14 and 1 select the alarm names that the tips and exchange texts are
        ' checked for.
        Down(supSlave, slaveLink, Frame(&H9400, VehBody(&H9402, CatBytes({1}, WordBytes(14), QW(t), DWordBytes(tip.Length), tip))))
        Down(supSlave, slaveLink, Frame(&H9400, VehBody(&H9403, CatBytes({3}, WordBytes(1), QW(t), DWordBytes(tip.Length), tip))))
        Assert.Contains("车牌号：" & Plate, tips.Single.MyRemoteHostIP)
        Assert.Contains("报警内容：前方拥堵", tips(0).MyRemoteHostIP)
        Assert.Contains("震动报警", tips(0).MyRemoteHostIP)
        Assert.Contains("车牌号：" & Plate, exg.Single.MyRemoteHostIP)
        Assert.Contains("超速报警", exg(0).MyRemoteHostIP)

        mgr.Batch_Send_Up_Warn_Msg_Urge_Todo_ACK(Plate, EnumCarColor.黑色, mainLink, 9001UI, EnumGBUpPlatformWarnMsgUrgeTodoAckResult.已处理完毕)
        ' The urge acknowledgement is the supervision id followed by one result byte, and this
        ' result value gives 1.
        Assert.Equal(CatBytes(DWordBytes(9001), {1}), UpSub(supMain, &H1400, &H1401).SubData)
        mgr.Batch_Send_Up_Warn_Msg_ADPT_INFO(Plate, EnumCarColor.黑色, mainLink, "超速", EnumGBUpPlatformWarnMsgADPTInfoWarnSrc.车载终端, EnumGBAlarm.超速报警, New Date(2026, 12, 15, 17, 0, 0), 77UI)
        ' The sub-data is source 1, alarm type 1, an 8-byte time, info id 77, text length 4 and
        ' the GBK text.
        Assert.Equal(CatBytes({1}, WordBytes(1), QW(t), DWordBytes(77), DWordBytes(4), Gbk.GetBytes("超速")), UpSub(supMain, &H1400, &H1402).SubData)
        mgr.Batch_Send_Up_Warn_Msg_ADPT_Todo_INFO(Plate, EnumCarColor.黑色, mainLink, 77UI, EnumGBUpPlatformWarnMsgUrgeTodoAckResult.处理中)
        Assert.Equal(CatBytes(DWordBytes(77), {0}), UpSub(supMain, &H1400, &H1403).SubData)
    End Sub

    ' --- control ---

    <Fact>
    Public Sub Control_DownCtrlEventFiveRequestParsersAndFiveAckSenders()
        ' One control message raises RecDOWN_CTRL_MSG with the plate, the sub-type and the raw
        ' sub-data. The tests then hand that sub-data, or hand-built bytes, to each request parser
        ' directly.
        Dim ctrl As ClassGBPlatformExgMsg = Nothing
        AddHandler mgr.RecDOWN_CTRL_MSG, Sub(s, mc, ex) ctrl = ex
        Dim text() As Byte = Gbk.GetBytes("请靠边停车")
        Down(supSlave, slaveLink, Frame(&H9500, VehBody(&H9503, CatBytes(DWordBytes(31), {2}, DWordBytes(text.Length), text))))
        Assert.Equal(Plate, ctrl.VehicleNo)
        Assert.Equal(CType(&H9503, GBUpPlatformSubDataType), ctrl.SubDataType)

        Dim msgId As UInteger, prio As EnumGBPlatformSuperVisionLevel, content As String = Nothing
        mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Text_Info_Req(CType(ctrl.SubData, Byte()), slaveLink, msgId, prio, content)
        Assert.Equal(31UI, msgId)
        Assert.Equal(CType(2, EnumGBPlatformSuperVisionLevel), prio)
        Assert.Equal("请靠边停车", content)
        ' Every non-digit character is dropped from the 20-byte number field.
        Assert.Equal("13800138000", mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Monitor_Vehicle_Req(Str("138-0013-8000", 20), slaveLink))
        Dim lens As Byte, res As EnumResolution
        mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Take_Photo_Req({3, 2}, slaveLink, lens, res)
        Assert.Equal(3, lens)
        Assert.Equal(CType(2, EnumResolution), res)
        Dim cmd As EnumGBTrackRecordControlCmd
        mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Take_Travel_Req({&H8}, slaveLink, cmd)
        Assert.Equal(CType(8, EnumGBTrackRecordControlCmd), cmd)
        Dim em As ClassGBTerminalControl = mgr.Batch_Slave_Rec_Down_Ctrl_Msg_Emergency_Monitoring_Req(
            CatBytes(Str("AUTH01", 10), Str("cmnet", 20), Str("user", 49), Str("pass", 22), Str("10.0.0.9", 32), WordBytes(7001), WordBytes(7002), QW(1765000000L)), slaveLink)
        Assert.Equal({"AUTH01", "cmnet", "user", "pass", "10.0.0.9"}, {em.监控平台鉴权码, em.拨号点名称, em.拨号用户名, em.拨号密码, em.地址})
        Assert.Equal({7001US, 7002US}, {em.TCP端口, em.UDP端口})
        Assert.Equal(1765000000L, em.连接到指定服务器结束时间)

        mgr.Batch_Send_Up_Ctrl_Msg_Monitor_Vehicle_ACK(Plate, EnumCarColor.黑色, EnumGBPlatformUpCtrlMsgMonitorVehicleACK.监听失败, mainLink)
        Assert.Equal({CByte(1)}, UpSub(supMain, &H1500, &H1501).SubData)
        ' The photo contains 0x5B, so the upward frame has to escape it and Up restore it before
        ' the byte comparison.
        Dim photo() As Byte = {&HFF, &HD8, &H5B, &HFF, &HD9}
        mgr.Batch_Send_Up_Ctrl_Msg_Take_Photo_ACK(Plate, EnumCarColor.黑色, EnumGBUpPlatformPhotoRspFlag.完成拍照, Gnss(113.65, 34.76), 3, CType(2, EnumResolution), CType(0, EnumGBMultiMediaFormatCode), photo, mainLink)
        Dim ph As Byte() = UpSub(supMain, &H1500, &H1502).SubData
        ' The sub-data is the flag byte, the 36-byte fix, the lens, a 4-byte photo length of 5,
        ' resolution 2, format 0 and then the photo bytes.
        Assert.Equal(CatBytes({1}, Gnss(113.65, 34.76), {3}, DWordBytes(5), {2, 0}, photo), ph)
        mgr.Batch_Send_Up_Ctrl_Msg_Text_Info_ACK(Plate, EnumCarColor.黑色, EnumGBUPPlatformCtrlMsgTextInfoACK.下发成功, 31UI, mainLink)
        Assert.Equal(CatBytes(DWordBytes(31), {0}), UpSub(supMain, &H1500, &H1503).SubData)
        mgr.Batch_Send_Up_Ctrl_Msg_TAKE_TRAVEL_ACK(Plate, EnumCarColor.黑色, CType(8, EnumGBTrackRecordControlCmd), "AB", mainLink)
        Assert.Equal(CatBytes({8}, DWordBytes(2), Gbk.GetBytes("AB")), UpSub(supMain, &H1500, &H1504).SubData)
        mgr.Batch_Send_Up_Ctrl_Msg__EMERGENCY_MONITORING_ACK(Plate, EnumCarColor.黑色, EnumGBUpPlatformCtrlMsgEmergencyMonitoringACK.无该车辆, mainLink)
        Assert.Equal({CByte(1)}, UpSub(supMain, &H1500, &H1505).SubData)
    End Sub

    ' --- base info ---

    <Fact>
    Public Sub BaseMsg_VehicleAddedForAKnownPlateIsAnsweredWithItsRecord()
        ' A plate that is not in the vehicle table gets no reply, since the first main-link frame
        ' read back is the answer to the known plate.
        Down(supSlave, slaveLink, Frame(&H9600, VehBody(&H9601, {}, "豫B00000")))
        Down(supSlave, slaveLink, Frame(&H9600, VehBody(&H9601, {})))
        Dim ack As PFrame = UpSub(supMain, &H1600, &H1601)
        Assert.Equal(Plate, ack.Plate)
        ' The answer text is built from the registered record: plate, colour, model, Yzbm, Vsn,
        ' GongSi and OwnerMobileTelephone.
        Assert.Equal("VIN:=豫A12345;VEHICLE_COLOR:=2;VEHICLE_TYPE:=11;TRANS_TYPE:=0;VEHICLE_NATIONALITY:=410100;OWERS_ID:=77;OWERS_NAME:=郑州客运;OWERS_TEL:=13800000000",
                     Gbk.GetString(ack.SubData))
    End Sub

    ' --- video ---

    Private Shared Function RealVideoReq(ByVal code As String) As Byte()
        ' The body is two leading bytes, the 64-byte authorization code and a 36-byte fix.
        Return VehBody(&H9801, CatBytes({1, 0}, Str(code, 64), Gnss(113.65, 34.76)))
    End Function

    Private Function FireDailyCode() As String
        ' The private timer handler is run by reflection, because the timer that would call it was
        ' stopped in the constructor.
        GetType(ClassGBUPFLinkManager).GetMethod("generatePwdTimer_TimeArrial", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mgr, {Nothing, Nothing})
        Dim f As PFrame = Up(supMain)
        Assert.Equal(&H1700, f.MsgId)
        ' 141 bytes = sub-type 2 + platform id 11 + two 64-character codes. The two codes must
        ' differ, and the test returns the first one.
        Assert.Equal(141, f.Body.Length)
        Assert.Equal(&H1701, f.Body(0) * 256 + f.Body(1))
        Assert.Equal(VideoPlatformId, Gbk.GetString(f.Body, 2, 11))
        Dim code As String = Gbk.GetString(f.Body, 13, 64)
        Assert.Matches("^[0-9A-Za-z]{64}$", code)
        Assert.NotEqual(code, Gbk.GetString(f.Body, 77, 64))
        Return code
    End Function

    ''' <summary>
    ''' With the daily code, real video, file list, playback and download are each answered on the
    ''' main link using the address and port given to Init. Passing transit True routes the same
    ''' real-video request to the transit event and leaves starts at 1.
    ''' </summary>
    <Fact>
    Public Sub Video_RealVideoFileListPlaybackDownloadAndTransit()
        Dim starts As New List(Of EnumGBAVLogicalChannelID)
        Dim lists As New List(Of ClassGBVideoResourcesListFormatReq)
        Dim playbacks As New List(Of ClassGBVideoResourcesListFormatReq)
        Dim downloads As New List(Of ClassGBVideoResourcesListFormatReq)
        Dim endAcks As New List(Of UShort)
        Dim transit As New List(Of MsgContentPlatform)
        AddHandler mgr.RecDown_RealVideo_Msg_StartUp, Sub(s, mc, v, ch, t) starts.Add(ch)
        AddHandler mgr.RecDown_RealVideo_FileList_Req, Sub(s, mc, v, r) lists.Add(r)
        AddHandler mgr.RecDown_Playback_Msg_Startup, Sub(s, mc, v, r) playbacks.Add(r)
        AddHandler mgr.RecDown_Download_Msg_Startup, Sub(s, mc, v, r) downloads.Add(r)
        AddHandler mgr.RecUp_Download_Msg_End_Inform_Ack, Sub(s, mc, v, r, sid) endAcks.Add(sid)
        AddHandler mgr.RecDown_NeedSendToTransitServer, Sub(s, mc) transit.Add(mc)
        Dim code As String = FireDailyCode()

        Down(supSlave, slaveLink, Frame(&H9800, RealVideoReq(code)))
        Assert.Equal(1, starts.Count)
        Dim ok As PFrame = UpSub(supMain, &H1800, &H1801)
        Assert.Equal(CatBytes({0}, Str("127.0.0.1", 32), WordBytes(7000)), ok.SubData)

        Dim req As New ClassGBVideoResourcesListFormatReq With {.logicalChannelID = 2, .startTime = New Date(2026, 12, 15, 8, 0, 0), .endTime = New Date(2026, 12, 15, 9, 0, 0)}
        Down(supSlave, slaveLink, Frame(&H9900, VehBody(&H9902, CatBytes(req.ToBytesUtc, Str(code, 64)))))
        Assert.Equal(New Date(2026, 12, 15, 9, 0, 0), lists.Single.endTime)
        Dim la As PFrame = UpSub(supMain, &H1900, &H1902)
        ' The file-list ack is a result byte 0 followed by a zero count.
        Assert.Equal(CatBytes({0}, DWordBytes(0)), la.SubData)

        Dim pb() As Byte = CatBytes({3, 0, 0, 0}, QW(ClassLibraryGB.ModulePacket.ConvertDateToUtc(New Date(2026, 12, 15, 8, 0, 0))), QW(0))
        Down(supSlave, slaveLink, Frame(&H9A00, VehBody(&H9A01, CatBytes(pb, Str(code, 64)))))
        Assert.Equal(3, playbacks.Single.logicalChannelID)
        Assert.Equal(New Date(2026, 12, 15, 8, 0, 0), playbacks(0).startTime)
        Dim pa As PFrame = UpSub(supMain, &H1A00, &H1A01)
        Assert.Equal(CatBytes(Str("127.0.0.1", 32), WordBytes(7000), {0}), pa.SubData)

        Dim ret As New ClassGBVideoResourcesListFormatRet With {.logicalChannelID = 4, .fileSize = 1048576UI}
        Down(supSlave, slaveLink, Frame(&H9B00, VehBody(&H9B01, CatBytes(ret.ToBytesUtc, Str(code, 64)))))
        Assert.Equal(1048576UI, CType(downloads.Single, ClassGBVideoResourcesListFormatRet).fileSize)
        ' The download end inform carries session id 12, which the ack event passes on as sid.
        Down(supSlave, slaveLink, Frame(&H9B00, VehBody(&H9B02, CatBytes({0}, WordBytes(12)))))
        Assert.Equal({12US}, endAcks)

        Down(supSlave, slaveLink, True, Frame(&H9800, RealVideoReq(code)))
        Assert.Equal(GBUpPlatFormDataType.Down_RealVideo_Msg_video, transit.Single.MsgID)
        Assert.Equal(1, starts.Count)
    End Sub

    <Fact>
    Public Sub Video_OnlyTheDailyCodeIsTakenABlankOrWrongCodeIsRefused()
        ' Refused requests are answered with the single byte 4, both before any daily code exists
        ' and after it has been generated.
        Down(supSlave, slaveLink, Frame(&H9800, RealVideoReq("WRONG")))
        Assert.Equal({CByte(4)}, UpSub(supMain, &H1800, &H1801).SubData)
        Down(supSlave, slaveLink, Frame(&H9800, RealVideoReq("")))
        Assert.Equal({CByte(4)}, UpSub(supMain, &H1800, &H1801).SubData)
        Dim code As String = FireDailyCode()
        Down(supSlave, slaveLink, Frame(&H9800, RealVideoReq("")))
        Assert.Equal({CByte(4)}, UpSub(supMain, &H1800, &H1801).SubData)
        Down(supSlave, slaveLink, Frame(&H9800, RealVideoReq(code)))
        Assert.Equal(0, UpSub(supMain, &H1800, &H1801).SubData(0))
    End Sub

    <Fact>
    Public Sub ExcuteOnTime_FiresOnceAtTheCurrentHour()
        Dim tags As New List(Of Object)
        ' The timer is set for the current hour, so it should fire almost at once.
        Dim t As New ClassExcuteOnTime(Now.Hour, "daily")
        AddHandler t.TimeArrial, Sub(o, tag)
                                     SyncLock tags
                                         tags.Add(tag)
                                     End SyncLock
                                 End Sub
        Dim until As Date = Now.AddSeconds(3)
        While tags.Count = 0 AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
        ' After the first event, waiting a further 1.1 s checks that the same hour does not fire a
        ' second time.
        Threading.Thread.Sleep(1100)
        StopTimer(t, "checkTimer")
        Assert.Equal({CObj("daily")}, tags)
    End Sub

    ' --- codecs ---

    <Fact>
    Public Sub Codecs_WakeupSetsExtInfoAndTheMultimediaItemRoundTrip()
        Dim sm As New ClassGBVideoSleepWakeupMode With {.手动唤醒 = EnumGBIsBitAlert.是}
        ' Each flag occupies one bit. The manual flag alone gives 4, and 3 sets the other two
        ' flags.
        Assert.Equal({CByte(4)}, sm.ToBytes)
        sm.FromByte(3)
        Assert.Equal({EnumGBIsBitAlert.是, EnumGBIsBitAlert.是, EnumGBIsBitAlert.否}, {sm.条件唤醒, sm.定时唤醒, sm.手动唤醒})
        Dim wt As New ClassGBVideoWakeupTypeSet With {.车辆开门 = EnumGBIsBitAlert.是, .紧急报警 = EnumGBIsBitAlert.是}
        Assert.Equal(5, wt.ToByte)
        Dim wd As New ClassGBVideoWakeupDaySet
        ' 0x41 sets bits 0 and 6, which map to the two day fields asserted below.
        wd.FromByte(&H41)
        Assert.Equal({EnumGBIsBitAlert.是, EnumGBIsBitAlert.是}, {wd.周一, wd.周日})
        Assert.Equal(&H41, wd.ToByte)
        Dim hp As New ClassGBVideoWakeUpHourParaSet
        hp.enableFlag.时间段2启用 = EnumGBIsBitAlert.是
        hp.time2WakeUp = New StruHourMinute With {.hour = 8, .minute = 5}
        hp.time2Close = New StruHourMinute With {.hour = 18, .minute = 30}
        ' The result is 17 bytes: the enable byte, then four periods of wake and close times, each
        ' as two BCD bytes. Period 2 is 08 05 and 18 30 at bytes 5–8.
        Assert.Equal(New Byte() {2, 0, 0, 0, 0, 8, 5, &H18, &H30, 0, 0, 0, 0, 0, 0, 0, 0}, hp.ToBytes)
        Dim av As New StruGBAVProperty
        ' The audio frame length is read from bytes 4 and 5 (0x0140 = 320), and the last byte
        ' gives 8 video channels.
        Assert.True(av.FromBytes({6, 1, 0, 16, 1, 64, 1, 98, 4, 8}))
        Assert.Equal({CInt(EnumGBAvEncodeType.G711A), 320, CInt(EnumGBAvEncodeType.H264), 8}, {CInt(av.audioEncodeType), CInt(av.audioFrameLen), CInt(av.videoEncodeType), CInt(av.maxVideoLogicalChannelNum)})

        Dim os As New ClassGBOverSpeedExtInfo
        Assert.True(os.FromBytes({2, 0, 0, 1, 2}))
        Assert.Equal({2, 0, 0, 1, 2}, os.ToBytes.Select(Function(b) CInt(b)))
        ' With type 0 only the type byte is written, so RegionID 9 is dropped.
        Assert.Equal({CByte(0)}, New ClassGBOverSpeedExtInfo With {.RegionID = 9}.ToBytes)
        Dim rr As New ClassGBRegionRoadAlertExt
        Assert.True(rr.FromBytes({4, 0, 0, 0, 7, 1}))
        Assert.Equal({4, 0, 0, 0, 7, 1}, rr.ToBytes.Select(Function(b) CInt(b)))
        Assert.Equal(EnumInOutZoneDirection.出, rr.RegionDirection)
        Dim dt As New ClassGBRoadDriveTimeExt
        ' The bytes hold a 4-byte road id 9, drive time 1×256 + 44 = 300, and a result byte.
        Assert.True(dt.FromBytes({0, 0, 0, 9, 1, 44, 1}))
        Assert.Equal(300US, dt.DriveTime)
        Assert.Equal({0, 0, 0, 9, 1, 44, 1}, dt.ToBytes.Select(Function(b) CInt(b)))
        ' The bytes are extension id 1, length 4, and then 300 as a big-endian dword.
        Assert.Equal({1, 4, 0, 0, 1, 44}, New ClassExtPositionInfoMsg(CType(1, EnumGBExtInfoIDEnum), 4, 300).ToBytes.Select(Function(b) CInt(b)))

        ' The item is 31 bytes: 3 leading bytes, four dwords, three words and a 6-byte time. It
        ' must come back byte for byte from ToBytes.
        Dim item() As Byte = CatBytes({0, 2, 1}, DWordBytes(1), DWordBytes(3), DWordBytes(34760000), DWordBytes(113650000), WordBytes(100), WordBytes(600), WordBytes(90), {&H26, &H12, &H15, &H17, &H30, 5})
        Dim mm As New ClassGBMultiMediaSearchAckBasic
        Assert.True(mm.FromBytes(item, 0, "13900000001", False))
        Assert.Equal(31, item.Length)
        Assert.Equal(item, CType(mm.ToBytes, Byte()))
    End Sub
End Class
