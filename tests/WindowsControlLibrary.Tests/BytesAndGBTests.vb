Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports WindowsControlLibrary.GBPlatform

Public Class BytesAndGBTests

    ''' <summary>
    ''' ModuleGB is found by name in the library assembly, and CallGB invokes its public shared
    ''' methods with late binding, so callers cast arguments to CUShort, CUInt or an enum to fit a
    ''' signature.
    ''' </summary>
    Private Shared ReadOnly GBModule As Type = GetType(ModulePublicFunction).Assembly.GetType("WindowsControlLibrary.ModuleGB")

    Private Shared Function CallGB(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GBModule.InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing, args)
    End Function

    Private Shared Function Hex(ByVal s As String) As Byte()
        ' Two hex digits make one byte; an odd trailing digit is ignored by the integer division.
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray()
    End Function

    Private Shared Function ToHex(ByVal b() As Byte) As String
        ' Uppercase with no separators, the same form as the expected strings.
        Return String.Concat(b.Select(Function(x) x.ToString("X2")))
    End Function

    <Fact>
    Public Sub Aes_RoundTripsAndMatchesKnownVector()
        Dim key() As Byte = Hex("000102030405060708090A0B0C0D0E0F")
        Dim iv() As Byte = Hex("0F0E0D0C0B0A09080706050403020100")
        Dim cipher() As Byte = encryptStringToBytes_AES("出租车 taxi 808", key, iv)
        Assert.Equal("078E934832856C85584AE1B78D87AF7D6FB98826CB393707814684CDF52B6DE3", ToHex(cipher))
        Assert.Equal("出租车 taxi 808", decryptStringFromBytes_AES(cipher, key, iv))
        ' An empty plaintext and a missing IV are both refused with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() encryptStringToBytes_AES("", key, iv))
        Assert.Throws(Of ArgumentNullException)(Function() decryptStringFromBytes_AES(cipher, key, Nothing))
        ' Decrypting with the wrong key must fail; ThrowsAny accepts whichever
        ' CryptographicException subtype the runtime raises.
        Assert.ThrowsAny(Of CryptographicException)(Function() decryptStringFromBytes_AES(cipher, iv, iv))
    End Sub

    <Fact>
    Public Sub WaveHeaders_DescribeMono16BitPcmAt8kHz()
        ' For 3200 data bytes the RIFF size is 3200 + 44 − 8 = 3236, and the byte rate 16000 is
        ' 8000 samples × 2 bytes.
        Dim h44() As Byte = GenerateWaveHead44(3200)
        Assert.Equal(44, h44.Length)
        Assert.Equal("RIFF", Encoding.ASCII.GetString(h44, 0, 4))
        Assert.Equal(3236, BitConverter.ToInt32(h44, 4))
        Assert.Equal("WAVEfmt ", Encoding.ASCII.GetString(h44, 8, 8))
        Assert.Equal({16, 1, 1, 8000, 16000}, {BitConverter.ToInt32(h44, 16), BitConverter.ToInt16(h44, 20), BitConverter.ToInt16(h44, 22), BitConverter.ToInt32(h44, 24), BitConverter.ToInt32(h44, 28)})
        Assert.Equal({2, 16}, {BitConverter.ToInt16(h44, 32), BitConverter.ToInt16(h44, 34)})
        Assert.Equal("data", Encoding.ASCII.GetString(h44, 36, 4))
        Assert.Equal(3200, BitConverter.ToInt32(h44, 40))

        ' With an 18-byte format block and a fact chunk, the header is 58 bytes and the RIFF size
        ' is 3200 + 58 − 8 = 3250.
        Dim h58() As Byte = GenerateWaveHead(3200)
        Assert.Equal(58, h58.Length)
        Assert.Equal(3250, BitConverter.ToInt32(h58, 4))
        Assert.Equal(18, BitConverter.ToInt32(h58, 16))
        ' ToInt32 at 34 reads bits-per-sample together with the following two bytes of the 18-byte
        ' block, so those two bytes must be zero for the result to be 16.
        Assert.Equal({8000, 16000, 2, 16}, {BitConverter.ToInt32(h58, 24), BitConverter.ToInt32(h58, 28), BitConverter.ToInt16(h58, 32), BitConverter.ToInt32(h58, 34)})
        Assert.Equal("fact", Encoding.ASCII.GetString(h58, 38, 4))
        Assert.Equal("0400000000530700", ToHex(h58.Skip(42).Take(8).ToArray()))
        Assert.Equal("data", Encoding.ASCII.GetString(h58, 50, 4))
        Assert.Equal(3200, BitConverter.ToInt32(h58, 54))
    End Sub

    <Fact>
    Public Sub AmbeFraming_WrapsSixBytePayloadsIntoFramesAndBack()
        ' The 62 bytes become 480 frame bytes, ten frames of 48; at six payload bytes per frame,
        ' only 60 are carried and the last 2 are dropped.
        Dim payload() As Byte = Enumerable.Range(1, 62).Select(Function(i) CByte(i)).ToArray()
        Dim frames() As Byte = EnscapeAMBEPacket(payload)
        Assert.Equal(480, frames.Length)
        ' Each 48-byte frame is a fixed 24-byte prefix, six payload bytes and 18 zero bytes.
        Assert.Equal("13EC00009030000000000000433000000000000000FF8000" & "010203040506" & New String("0"c, 36), ToHex(frames.Take(48).ToArray()))
        Assert.Equal(payload.Take(60).ToArray(), BatchAMBECompact(frames))
        ' Removing one byte leaves nine whole frames, so 54 payload bytes come back.
        Assert.Equal(54, BatchAMBECompact(frames.Take(479).ToArray()).Length)
        Assert.Null(BatchAMBECompact(Nothing))
        ' New Byte(24) has 25 elements, which is not accepted.
        Assert.ThrowsAny(Of ArgumentException)(Function() EnscapeAMBEPacketBasic(New Byte(24) {}))
    End Sub

    <Fact>
    Public Sub ByteAndNumberHelpers_ConvertAsDocumented()
        ' The top bit holds the sign: &H85 is −5 and &H80 is 0; going the other way, 200 does not
        ' fit in seven bits and gives 0.
        Assert.Equal({-5, 5, 0}, {GetTempNum(CByte(&H85)), GetTempNum(CByte(5)), GetTempNum(CByte(&H80))}.Select(Function(x) CInt(x)))
        Assert.Equal({&H85, 5, 0}, {GetTempNum(-5), GetTempNum(5), GetTempNum(200)}.Select(Function(x) CInt(x)))
        ' Only trailing zeros are trimmed, and FindEndEmptyIndex reports −1 for an all-zero array.
        Assert.Equal(New Byte() {1, 0, 2}, RemoveEndEmptyBytes(New Byte() {1, 0, 2, 0, 0}))
        Assert.Equal(-1, FindEndEmptyIndex(New Byte() {0, 0}))
        ' Empty entries are skipped and spaces around a number are tolerated.
        Assert.Equal(New Byte() {1, 2, 255}, ConvertStringSplitWithDouHao2ArrOfByte("1,,2, 255,"))
        ' 11 is the value you get when the first digit is taken as the lowest bit: 1 + 2 + 0 + 8.
        Assert.Equal(11L, ConvertBinaryStrToInt64("1101"))
        ' Only the byte 1 counts as True; 2 gives False.
        Assert.Equal({1, 0, 1}, {ConvertBooleanToByte(True), ConvertBooleanToByte(False), If(ConvertByteToBoolean(1) And Not ConvertByteToBoolean(2), 1, 0)}.Select(Function(x) CInt(x)))
        Assert.True(ConvertYesNoToBoolean(ConvertBooleanToYesNo(True)) And Not ConvertYesNoToBoolean(ConvertBooleanToYesNo(False)))
        ' Degrees become degrees and minutes: 116.5 is 116° 30.0000′, and 3930.0 reads back as 39
        ' + 30/60 = 39.5.
        Assert.Equal("11630.0000", ConvertLngLatToString(116.5))
        Assert.Equal(39.5, ConvertDDMMToD(3930.0), 9)
        Assert.Equal(116.397128, ConvertDDMMToD(CDbl(ConvertLngLatToString(116.397128))), 6)
        ' 08:30 is 8 × 3600 + 30 × 60 = 30600 seconds; text without the colon is refused with −1.
        Assert.Equal({30600, -1}, {ConvertHHmmToInt("08:30"), ConvertHHmmToInt("0830")})
    End Sub

    <Theory>
    <InlineData(New Integer() {5, 1}, 1, 5)>
    <InlineData(New Integer() {3, 9, 1}, 1, 9)>
    <InlineData(New Integer() {4, 8, 2, 7, 6}, 2, 8)>
    Public Sub MinMax_FindSmallestAndLargest(ByVal arr() As Integer, ByVal expMin As Integer, ByVal expMax As Integer)
        ' ToArray gives each call its own copy, so a function that reorders the array cannot
        ' change what the other call sees.
        Assert.Equal(expMin, Min(arr.ToArray()))
        Assert.Equal(expMax, Max(arr.ToArray()))
    End Sub

    <Fact>
    Public Sub StringHelpers_FormatListsAndSqlAsDocumented()
        ' Leading and trailing commas are removed, and the inner run of three commas becomes two,
        ' keeping one empty item.
        Assert.Equal("a,,b", FormatStringSplitByComma(",a,,,b,"))
        Dim star As String = ConvertListToStringSplitByStar(New List(Of String) From {"a", "", "b"})
        Assert.Equal("a**b", star)
        ' Empty items survive joining with * but are dropped when the string is split back.
        Assert.Equal({"a", "b"}, GetListFromStringSplitByStar(star))
        Assert.Equal("a*b*", RemoveSamePoints("a*a*b*"))
        ' Items are trimmed and quoted with inner quotes doubled; empty items vanish, so a list of
        ' only blanks gives an empty string.
        Assert.Equal("'a',' b''c'", GetSQLStatementsSplitWithComma(" a, b'c, "))
        Assert.Equal(" name like '%a%' or name like '%b''%' ", GetSQLStatementsSplitWithCommaLike("a,b'", "name"))
        Assert.Equal("", GetSQLStatementsSplitWithComma(" , "))
        Dim s As String = "a*b,c;d#e"
        ' Changes s in place: * is removed and the comma, semicolon and # become full-width
        ' characters.
        ReplaceStrWithCaps(s)
        Assert.Equal("ab，c；d＃e", s)
        ' The area prefix is removed only when the address carries it.
        Assert.Equal("Y路", GetCompactAddr("X区Y路", "X区"))
        Assert.Equal("Z路", GetCompactAddr("Z路", "X区"))
        ' The ten digits read as hour, minute, day, month and two-digit year: 10 30 15 03 24.
        Assert.Equal(New Date(2024, 3, 15, 10, 30, 0), GetZhthFormatDate("1030150324"))
        Dim pwd As String = GenerateRandomString(64)
        ' The pattern allows letters and the digits 1 to 9, so 0 must never appear.
        Assert.Matches("^[a-zA-Z1-9]{64}$", pwd)
    End Sub

    <Theory>
    <InlineData(45, "东北")>
    <InlineData(350, "正北")>
    <InlineData(360, "")>
    Public Sub GetFangXiang_NamesEightSectors(ByVal angle As Short, ByVal expected As String)
        ' 45 falls in the north-east sector and 350 in north; 360 gives an empty name.
        Assert.Equal(expected, GetFangXiang(angle))
    End Sub

    <Theory>
    <InlineData("241215103045", 0, 6, 2024, 12, 15, 10, 30, 45)>
    <InlineData("FF2403091208", 1, 5, 2024, 3, 9, 12, 8, 0)>
    Public Sub TrackRecorderClock_ReadsBcdTime(ByVal data As String, ByVal start As Integer, ByVal len As Integer, ByVal y As Integer, ByVal mo As Integer, ByVal d As Integer, ByVal h As Integer, ByVal mi As Integer, ByVal s As Integer)
        Dim expected As New Date(y, mo, d, h, mi, s)
        ' The second row starts at offset 1 and reads five bytes, so the FF is skipped and there
        ' is no seconds byte, which leaves seconds at 0.
        Assert.Equal(expected, CallGB("CmdGetTrackRecorderClock", Hex(data), start, len))
        Assert.Equal(expected, CallGB("CmdGetTrackRecorderClock", Hex(data).Skip(start).Take(len).ToArray()))
    End Sub

    <Fact>
    Public Sub TrackRecorderClock_ShortOrInvalidDataGivesNow()
        Dim before As Date = Now
        ' Four bytes are too few and month 13 is invalid; both return the current time, bracketed
        ' by the times read before and after.
        Dim shortRead As Date = CallGB("CmdGetTrackRecorderClock", Hex("24031510"))
        Dim badMonth As Date = CallGB("CmdGetTrackRecorderClock", Hex("241315103045"), 0, 6)
        Assert.InRange(shortRead, before, Now)
        Assert.InRange(badMonth, before, Now)
    End Sub

    <Theory>
    <InlineData(&H200, 0, 0, "13800138000", 1, 28, 0, 0, "0200001C013800138000" & "0001")>
    <InlineData(&H8103, 1, 0, "013912345678", &H1234, 100, &H102, &HFF, "81032064013912345678" & "1234" & "0102" & "00FF")>
    <InlineData(&H8A00, 0, 1, "13912345678", &HFFFF, 1023, 0, 0, "8A00" & "07FF" & "013912345678" & "FFFF")>
    Public Sub BatchMsgHeadCombin_BuildsJtt808Header(ByVal msgId As Integer, ByVal split As Integer, ByVal encrypt As Integer, ByVal sim As String, ByVal serial As Integer, ByVal bodyLen As Integer, ByVal total As Integer, ByVal index As Integer, ByVal expectedHex As String)
        ' The word after the message ID is the body length plus flag bits: splitting adds 0x2000
        ' (100 becomes 2064) and encryption adds 0x0400 (1023 becomes 07FF); an 11-digit number
        ' gets a leading 0.
        Dim head() As Byte = CallGB("BatchMsgHeadCombin", CType(msgId, EnumGBMsgDefine), CType(split, EnumGBIsPacketSplit), CType(encrypt, EnumGBIsEncrypt), sim, CUShort(serial), CUShort(bodyLen), CUShort(total), CUShort(index))
        Assert.Equal(expectedHex, ToHex(head))
    End Sub

    <Theory>
    <InlineData(44, 300, "440300")>
    <InlineData(11, 0, "110000")>
    Public Sub GetRegionCode_JoinsProvinceAndCityIds(ByVal syid As Integer, ByVal xyid As Integer, ByVal expected As String)
        ' The province ID is followed by the city ID padded to four digits: 44 and 300 give
        ' 440300, and 11 and 0 give 110000.
        Dim tr As New ClassGBTerminalRegister With {.SYID = CUShort(syid), .XYID = CUShort(xyid)}
        Assert.Equal(expected, CallGB("GetRegionCode", tr))
    End Sub

    <Theory>
    <InlineData("GetVideoSignalLostAlert", 5L, "第1 3 通道产生视频信号丢失报警")>
    <InlineData("GetVideoSignalLostAlert", 0L, "第通道产生视频信号丢失报警")>
    <InlineData("GetVideoSignalMaskAlert", 5L, "第1 3 通道产生视频信号遮挡报警")>
    <InlineData("GetVideoMemoryFaultAlert", &H8001L, "第1 16 号存储器故障报警")>
    Public Sub VideoAlarmTexts_NumberChannelsFromOne(ByVal name As String, ByVal flag As Long, ByVal expected As String)
        ' Bit i names channel i + 1: 5 has bits 0 and 2, giving channels 1 and 3, and &H8001 gives
        ' 1 and 16; the memory alert takes a UShort and the others a UInteger.
        Dim arg As Object = If(name = "GetVideoMemoryFaultAlert", CObj(CUShort(flag)), CObj(CUInt(flag)))
        Assert.Equal(expected, CallGB(name, arg))
    End Sub

    <Fact>
    Public Sub InfoPoint_TextAndVehicleFormsRoundTrip()
        Dim p As New ClassInfoPoint With {.TerminalID = "T001", .Lng = 113.654321, .Lat = 34.765432, .Sn = 7, .CreateDate = New Date(2024, 3, 15, 10, 30, 45),
            .jingBianHao = "J-01", .jingLeiBie = "雨水", .jingGaiXingHao = "G5", .addr = "金水路,1号;东", .guanWangNo = "W9", .jingShen = 3.25D, .baoJingShen = 2.5D,
            .jingKouDiMianGaoCheng = 101.5D, .jingKouGuanDiGaoCheng = 98.75D, .chuanGanQiShen = 1.2D, .contactCompany = "水务,公司", .contactMan = "张三", .phone = "13800138000",
            .collectMan = "李四", .collectDate = New Date(2024, 3, 1, 8, 0, 0), .memoInfo = "备注;无", .alertPhone = "110", .nextJings = "J-02,J-03", .extInfo = "x"}
        Dim line As String = p.ToString()
        ' With 24 fields split on commas, any commas and semicolons inside values must become
        ' full-width, as the addr and nextJings checks show.
        Assert.Equal(24, line.Split(","c).Length)
        Dim q As New ClassInfoPoint
        Assert.True(q.FromStr(line.Split(","c)))
        ' Reading the line back and writing it again gives the same text, so every field survives
        ' the text form.
        Assert.Equal(line, q.ToString())
        Assert.Equal("金水路，1号；东", q.addr)
        Assert.Equal("J-02，J-03", q.nextJings)
        Assert.Equal(New Date(2024, 3, 1, 8, 0, 0), q.collectDate)
        Assert.Equal(113.654321, q.Lng)

        Dim r As New ClassInfoPoint
        Assert.True(r.FromVehicle(p.ToVehicle()))
        ' Through the vehicle form, collectDate comes back as CreateDate; that is the only
        ' difference from the original line.
        Assert.Equal(p.ToString().Replace(p.collectDate.ToString(), p.CreateDate.ToString()), r.ToString())

        Dim text As String = p.ToStr(12.3D)
        Assert.Contains("终端号：T001,当前水位(cm)：12.30" & vbCrLf & "地井号：J-01", text)
        Assert.Contains("位置描述：金水路，1号；东" & vbCrLf, text)

        Dim untouched As New ClassInfoPoint With {.TerminalID = "keep"}
        ' Twenty fields are too few, so FromStr returns False and leaves the object unchanged.
        Assert.False(untouched.FromStr(line.Split(","c).Take(20).ToArray()))
        Assert.Equal("keep", untouched.TerminalID)
    End Sub
End Class
