''' <summary>
''' Checks shared helpers for track thinning, steady-run detection, table naming, date splitting,
''' labels, persistence files, SQL fragments, grid headers and drawing. Each test builds its input
''' locally and compares the result with a compact expected string or value. Three private helpers
''' shape that text: one turns tokens into ClassSendMsg lists, one maps kept items back to their
''' source positions, and one formats date pieces. The tests share no state, file tests create and
''' delete their own temp files, and graphics tests dispose what they create.
''' </summary>
Public Class TrackAndHelperTests

    ''' <summary>
    ''' Builds one ClassSendMsg per space-separated token and fills only the named field. For "K", a
    ''' token "3:2" sets longitude 3 and latitude 2. CDbl and CShort parse with the current culture,
    ''' so the dotted decimals assume "." is the decimal separator.
    ''' </summary>
    Private Shared Function Points(ByVal field As String, ByVal values As String) As List(Of ClassSendMsg)
        Dim r As New List(Of ClassSendMsg)
        For Each v As String In values.Split(" "c)
            Dim sm As New ClassSendMsg
            Dim p() As String = v.Split(":"c)
            Select Case field
                Case "Lng" : sm.MyRecLongtitude = CDbl(p(0))
                Case "Lat" : sm.MyRecLatitude = CDbl(p(0))
                Case "Angle" : sm.MyRecAngel = CShort(p(0))
                Case "K" : sm.MyRecLongtitude = CDbl(p(0)) : sm.MyRecLatitude = CDbl(p(1))
            End Select
            r.Add(sm)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Reports each kept item as its IndexOf position in src, so an expected "0,2,3" means those
    ''' source entries survived. An item that src cannot find would show as -1.
    ''' </summary>
    Private Shared Function Indices(Of T)(ByVal src As IList(Of T), ByVal kept As IEnumerable(Of T)) As String
        Return String.Join(",", kept.Select(Function(x) src.IndexOf(x)))
    End Function

    ''' <summary>
    ''' Writes each piece as start~end with seconds, joined by "|". An empty list gives an empty
    ''' string, which is how "no pieces" is asserted.
    ''' </summary>
    Private Shared Function Pieces(ByVal l As List(Of DateInMonth)) As String
        Return String.Join("|", l.Select(Function(d) d.StartDate.ToString("yy-MM-dd HH:mm:ss") & "~" & d.EndDate.ToString("yy-MM-dd HH:mm:ss")))
    End Function

    <Fact>
    Public Sub TrackThinning_KeepsStartCornerAndEnd()
        Dim track As New List(Of ClassSendMsg)
        For Each p In {"116.3000,39.9000,0", "116.3000,39.9000,0", "116.3000,39.9010,0", "116.3000,39.9020,0",
                       "116.3010,39.9030,90", "116.3020,39.9040,90", "116.3030,39.9050,90"}
            Dim v() As String = p.Split(","c)
            track.Add(New ClassSendMsg With {.MyRecLongtitude = CDbl(v(0)), .MyRecLatitude = CDbl(v(1)), .MyRecAngel = CShort(v(2))})
        Next
        ' Point 1 repeats point 0, points 2 and 3 head north at angle 0, and 4 to 6 turn to angle
        ' 90. The chained filters keep the start, the last point before the turn, the corner and
        ' the end.
        Dim thin As List(Of ClassSendMsg) = FilterByK(FilterByLat(FilterByLng(FilterByAngle(track))))
        Assert.Equal("0,3,4,6", Indices(track, thin))
        ' Consecutive repeated "*" pieces collapse to one and the result ends with "*".
        Assert.Equal("116.3,39.9*116.3,39.901*", RemoveSamePoints("116.3,39.9*116.3,39.9*116.3,39.901"))
    End Sub

    ''' <summary>
    ''' In every row the last index survives, and a single point keeps index 0. Within a run of
    ''' equal values, such as the three 90s or the three 39.2s, the first and last of the run are
    ''' kept. K rows give lng:lat pairs, so that filter sees positions rather than one field.
    ''' </summary>
    <Theory>
    <InlineData("Lng", "116.1 116.1 116.1 116.2 116.3", "0,2,3,4")>
    <InlineData("Lng", "116.00001 116.00004 116.00004 116.00006 116.00009 116.0002", "0,2,3,4,5")>
    <InlineData("Lng", "116.1", "0")>
    <InlineData("Lat", "39.1 39.2 39.2 39.2", "0,1,3")>
    <InlineData("Angle", "90 90 90 180 180 270", "0,2,3,4,5")>
    <InlineData("K", "0:0 1:1 2:2 3:3 5:4 7:5", "0,1,3,4,5")>
    <InlineData("K", "0:0 1:0 2:1 3:2", "0,2,3")>
    <InlineData("K", "0:0", "0")>
    Public Sub Filters_KeepRunEdgesUpToTheLastPoint(ByVal field As String, ByVal values As String, ByVal expected As String)
        Dim src As List(Of ClassSendMsg) = Points(field, values)
        Dim r As List(Of ClassSendMsg)
        ' Case Else sends "K", and any other label, to FilterByK.
        Select Case field
            Case "Lng" : r = FilterByLng(src)
            Case "Lat" : r = FilterByLat(src)
            Case "Angle" : r = FilterByAngle(src)
            Case Else : r = FilterByK(src)
        End Select
        Assert.Equal(expected, Indices(src, r))
    End Sub

    ''' <summary>
    ''' The output ends with "*" whether or not the input did, so "a" becomes "a*".
    ''' </summary>
    <Theory>
    <InlineData("a*a*b*", "a*b*")>
    <InlineData("a*a*b", "a*b*")>
    <InlineData("a*b*b", "a*b*")>
    <InlineData("a", "a*")>
    Public Sub RemoveSamePoints_CollapsesRepeatsKeepingTheLastPiece(ByVal track As String, ByVal expected As String)
        Assert.Equal(expected, RemoveSamePoints(track))
    End Sub

    ''' <summary>
    ''' pRate arrives as a string and is converted with CDec because Decimal cannot be an attribute
    ''' argument. In these rows a run needs at least continueInt members and the outliers 30 and 80
    ''' end a run. The zero run yields nothing, and "5,5" is too short to yield anything.
    ''' </summary>
    <Theory>
    <InlineData("10,11,10,30", 3, "0.2", "10,11,10")>
    <InlineData("50,52,49,51,80,50,50,50", 3, "0.1", "50,52,49,51|50,50,50")>
    <InlineData("0,0,0,5,5,5", 3, "0.1", "5,5,5")>
    <InlineData("5,5", 3, "0.1", "")>
    Public Sub GetAvgListInArray_FindsSteadyRuns(ByVal src As String, ByVal continueInt As Integer, ByVal pRate As String, ByVal expected As String)
        Dim arr() As Integer = src.Split(","c).Select(Function(s) CInt(s)).ToArray
        Dim runs As List(Of Integer()) = GetAvgListInArray(arr, continueInt, CDec(pRate))
        Assert.Equal(expected, String.Join("|", runs.Select(Function(a) String.Join(",", a))))
    End Sub

    <Fact>
    Public Sub GetAvgListInArray_SendMsgOverloadsReadTheirOwnField()
        Dim speed() As Single = {50, 52, 49, 51, 80}
        Dim oil() As Single = {10, 30, 10, 10, 10}
        ' Speed, oil and weight differ per message, so each overload's result shows which field it
        ' reads.
        Dim msgs() As ClassSendMsg = Enumerable.Range(0, 5).Select(Function(i) New ClassSendMsg With {.MyRecSpeed = speed(i), .Oil = oil(i), .weight = 100}).ToArray
        ' Shows each returned run as source indices, with runs separated by "|".
        Dim show = Function(runs As List(Of ClassSendMsg())) String.Join("|", runs.Select(Function(a) Indices(msgs, a)))
        ' Speed 80 breaks the run after index 3, all weights are 100 so every message is kept, and
        ' the oil spike 30 at index 1 leaves only 2 to 4.
        Assert.Equal("0,1,2,3", show(GetAvgListInArray(msgs, 3, 0.1D)))
        Assert.Equal("0,1,2,3,4", show(GetAvgListInArrayWeight(msgs, 3, 0.1D)))
        Assert.Equal("2,3,4", show(GetAvgListInArrayOil(msgs, 3, 0.1D)))
    End Sub

    ''' <summary>
    ''' byMonth appends a two-digit month, byDaily appends yyyyMMdd, and the offline table has its
    ''' own base name. CType(7, ...) passes an undefined store type, which yields an empty string.
    ''' </summary>
    <Theory>
    <InlineData(EnumTableName.alert, EnumTableStoreType.byMonth, "alert03")>
    <InlineData(EnumTableName.alert, EnumTableStoreType.byDaily, "alert20240305")>
    <InlineData(EnumTableName.offline, EnumTableStoreType.byDaily, "OfflineTable20240305")>
    <InlineData(EnumTableName.alert, CType(7, EnumTableStoreType), "")>
    Public Sub GetTableName_NamesThePartition(ByVal table As EnumTableName, ByVal storeType As EnumTableStoreType, ByVal expected As String)
        Assert.Equal(expected, GetTableName(New Date(2024, 3, 5, 10, 0, 0), table, storeType))
    End Sub

    ''' <summary>
    ''' In daily and monthly splits, later pieces start at 00:00:01 while splitday starts them at
    ''' 00:00:00. Hour pieces start exactly on the hour. Every split ends its last piece at the
    ''' exact end time, and equal start and end give no pieces. The monthly row crosses a year
    ''' boundary.
    ''' </summary>
    <Theory>
    <InlineData("daily", "24-03-01 10:00", "24-03-03 08:00", "24-03-01 10:00:00~24-03-01 23:59:59|24-03-02 00:00:01~24-03-02 23:59:59|24-03-03 00:00:01~24-03-03 08:00:00")>
    <InlineData("monthly", "23-12-20 10:00", "24-02-10 00:00", "23-12-20 10:00:00~23-12-31 23:59:59|24-01-01 00:00:01~24-01-31 23:59:59|24-02-01 00:00:01~24-02-10 00:00:00")>
    <InlineData("day", "24-01-31 22:00", "24-02-01 01:00", "24-01-31 22:00:00~24-01-31 23:59:59|24-02-01 00:00:01~24-02-01 01:00:00")>
    <InlineData("hour", "24-01-01 10:20", "24-01-01 12:10", "24-01-01 10:20:00~24-01-01 10:59:59|24-01-01 11:00:00~24-01-01 11:59:59|24-01-01 12:00:00~24-01-01 12:10:00")>
    <InlineData("hour", "24-01-01 10:20", "24-01-01 11:05", "24-01-01 10:20:00~24-01-01 10:59:59|24-01-01 11:00:00~24-01-01 11:05:00")>
    <InlineData("hour", "24-01-01 10:20", "24-01-01 10:50", "24-01-01 10:20:00~24-01-01 10:50:00")>
    <InlineData("hour", "24-01-01 10:20", "24-01-01 10:20", "")>
    <InlineData("splitday", "24-01-01 18:00", "24-01-02 06:00", "24-01-01 18:00:00~24-01-01 23:59:59|24-01-02 00:00:00~24-01-02 06:00:00")>
    <InlineData("splitday", "24-01-01 10:00", "24-01-03 08:00", "24-01-01 10:00:00~24-01-01 23:59:59|24-01-02 00:00:00~24-01-02 23:59:59|24-01-03 00:00:00~24-01-03 08:00:00")>
    Public Sub DateRanges_SplitIntoTablePieces(ByVal how As String, ByVal startText As String, ByVal endText As String, ByVal expected As String)
        Dim fmt As String = "yy-MM-dd HH:mm"
        ' Passing Nothing as the provider means the current culture, which is harmless for this
        ' all-numeric fixed format.
        Dim st As Date = Date.ParseExact(startText, fmt, Nothing)
        Dim en As Date = Date.ParseExact(endText, fmt, Nothing)
        Dim l As New List(Of DateInMonth)
        Select Case how
            Case "daily" : GetMonthStr(st, en, l, EnumTableStoreType.byDaily)
            Case "monthly" : GetMonthStr(st, en, l, EnumTableStoreType.byMonth)
            Case "day" : GetDayStr(st, en, l)
            Case "hour" : SplitDateByHour(st, en, l)
            Case "splitday" : SplitDateByDay(st, en, l)
        End Select
        Assert.Equal(expected, Pieces(l))
    End Sub

    <Fact>
    Public Sub DateParsing_ReadsTerminalTexts()
        ' The text is read as HHmmddMMyy, so "1430250324" is 14:30 on 25 March 2024. Day 32 in the
        ' next call must throw.
        Assert.Equal(New Date(2024, 3, 25, 14, 30, 0), GetZhthFormatDate("1430250324"))
        Assert.ThrowsAny(Of Exception)(Function() GetZhthFormatDate("1430320324"))
        ' 8*3600 + 30*60 = 30600, any seconds part is ignored, and text without a colon gives -1.
        Assert.Equal(30600, ConvertHHmmToInt("08:30"))
        Assert.Equal(30600, ConvertHHmmToInt("08:30:15"))
        Assert.Equal(-1, ConvertHHmmToInt("0830"))
    End Sub

    <Fact>
    Public Sub ValueLabels_NameTheValues()
        Assert.Equal("星期日", GetChineseWeekName(0))
        ' Index 7 is out of range for the week table and returns Nothing.
        Assert.Null(GetChineseWeekName(7))
        ' GetChineseWeekName1 is shifted by one, so 6 returns the label GetChineseWeekName gives
        ' for 0.
        Assert.Equal("星期日", GetChineseWeekName1(6))
        Assert.Equal("星期二", GetChineseWeekName1(1))
        Assert.Equal("启用", GetIsEnableName(EnumIsEnabled.启用))
        Assert.Equal("是", ConvertBooleanToYesNo(True))
        Assert.Equal("否", ConvertBooleanToYesNo(False))
        Assert.True(ConvertYesNoToBoolean("是"))
        ' Only the Chinese yes label converts to True, and English "yes" does not.
        Assert.False(ConvertYesNoToBoolean("yes"))
        Assert.Equal(1, ConvertBooleanToByte(True))
        ' Only 1 maps to True, and 2 gives False.
        Assert.False(ConvertByteToBoolean(2))
        Assert.True(ConvertByteToBoolean(1))
        ' The speeding alarm name is followed by the value and a KM/H unit.
        Assert.Equal("超速报警80KM/H", GetAlertStr(EnumGBAlarm.超速报警, "80"))
    End Sub

    ''' <summary>
    ''' 350 falls in the same sector as 0, so north wraps around, while 360 is outside the accepted
    ''' range and returns "".
    ''' </summary>
    <Theory>
    <InlineData(0, "正北")>
    <InlineData(45, "东北")>
    <InlineData(180, "正南")>
    <InlineData(300, "西北")>
    <InlineData(350, "正北")>
    <InlineData(360, "")>
    Public Sub GetFangXiang_NamesTheSector(ByVal angle As Short, ByVal expected As String)
        Assert.Equal(expected, GetFangXiang(angle))
    End Sub

    ''' <summary>
    ''' In every row but the last, the result keeps the counter modulo 100000 and takes the
    ''' candidate nearest the stored reading. For example, 1200 against 351000 gives 301200, which
    ''' is nearer than 401200. The 1e20 row leaves the counter unchanged.
    ''' </summary>
    <Theory>
    <InlineData(60000.0, 150000.0, 160000.0)>
    <InlineData(1200.0, 351000.0, 301200.0)>
    <InlineData(500.0, 295000.0, 300500.0)>
    <InlineData(49998.0, 150000.0, 149998.0)>
    <InlineData(5000.0, 3000.0, 5000.0)>
    <InlineData(5.0, 1.0E+20, 5.0)>
    Public Sub BatchOilLLJ_UnwrapsTheCounter(ByVal counter As Double, ByVal stored As Double, ByVal expected As Double)
        ' Both values start as the counter and must both come back unwrapped, each paired with the
        ' same stored reading.
        Dim a As Double = counter, b As Double = counter
        BatchOilLLJ(a, b, stored, stored)
        Assert.Equal(expected, a)
        Assert.Equal(expected, b)
    End Sub

    <Fact>
    Public Sub MemFiles_RestoreHashtablesAndMergeAppendedGraphs()
        Dim f As String = IO.Path.GetTempFileName()
        Try
            ' GetTempFileName creates an empty file, and reading it yields an empty table rather
            ' than Nothing.
            Assert.Equal(0, ReadMemFile2Hashtable(f).Count)
            Assert.True(SaveMemFileFromHashtable(f, New Hashtable From {{"t1", 5}, {"t2", "x"}}, "test"))
            ' On append, keys already saved keep their first value, so t1 stays 5 and only t3 is
            ' added.
            Assert.True(SaveMemFileFromHashtable(f, New Hashtable From {{"t1", 9}, {"t3", 7}}, "test", IO.FileMode.Append))
            Dim ht As Hashtable = ReadMemFile2Hashtable(f)
            Assert.Equal(3, ht.Count)
            Assert.Equal(5, ht("t1"))
            Assert.Equal("x", ht("t2"))
            Assert.Equal(7, ht("t3"))
            ' Saving with the default mode replaces the whole file, leaving only t9.
            Assert.True(SaveMemFileFromHashtable(f, New Hashtable From {{"t9", 1}}, "test"))
            Assert.Equal(New Object() {"t9"}, ReadMemFile2Hashtable(f).Keys.Cast(Of Object).ToArray)
        Finally
            IO.File.Delete(f)
        End Try
        ' Once the file is gone, reading returns Nothing.
        Assert.Null(ReadMemFile2Hashtable(f))
        ' This path treats the deleted temp file as a folder, so saving fails and returns False
        ' instead of throwing.
        Assert.False(SaveMemFileFromHashtable(IO.Path.Combine(f, "no", "dir.mem"), New Hashtable, "test"))
    End Sub

    <Fact>
    Public Sub MemFiles_RestoreQueuesInOrder()
        Dim f As String = IO.Path.GetTempFileName()
        Dim g As String = IO.Path.GetTempFileName()
        Try
            Assert.True(SaveMemFileFromQueue(f, New Queue({"a", "b"}), "test"))
            ' Appended items come back after earlier ones, in saving order.
            Assert.True(SaveMemFileFromQueue(f, New Queue({"c"}), "test", IO.FileMode.Append))
            Assert.Equal(New Object() {"a", "b", "c"}, ReadMemFile2Queue(f).ToArray)
            Dim q1 As New Queue(Of KeyValuePair(Of String, String))({New KeyValuePair(Of String, String)("k1", "v1")})
            Dim q2 As New Queue(Of KeyValuePair(Of String, String))({New KeyValuePair(Of String, String)("k2", "v2")})
            Assert.True(SaveMemFileFromQueue(g, q1, "test"))
            Assert.True(SaveMemFileFromQueue(g, q2, "test", IO.FileMode.Append))
            ' The key/value variant restores pairs from both saves in order.
            Assert.Equal("k1=v1,k2=v2", String.Join(",", ReadMemFile2QueueKeyValueString(g).Select(Function(kv) kv.Key & "=" & kv.Value)))
        Finally
            IO.File.Delete(f)
            IO.File.Delete(g)
        End Try
        Assert.Null(ReadMemFile2Queue(f))
        Assert.Null(ReadMemFile2QueueKeyValueString(g))
    End Sub

    ''' <summary>
    ''' Empty pieces are dropped, single quotes are doubled, and input with no non-empty piece gives
    ''' "".
    ''' </summary>
    <Theory>
    <InlineData(" a, b'c, ", "'a',' b''c'")>
    <InlineData(",长安街,,", "'长安街'")>
    <InlineData(",,", "")>
    Public Sub GetSQLStatementsSplitWithComma_BuildsQuotedInList(ByVal names As String, ByVal expected As String)
        Assert.Equal(expected, GetSQLStatementsSplitWithComma(names))
    End Sub

    ''' <summary>
    ''' Each non-blank piece becomes a padded LIKE '%piece%' clause, joined by " or ", with quotes
    ''' doubled. Blank input gives "".
    ''' </summary>
    <Theory>
    <InlineData("a,b", " roadName like '%a%' or roadName like '%b%' ")>
    <InlineData(" ,o'k, ", " roadName like '%o''k%' ")>
    <InlineData(" ", "")>
    Public Sub GetSQLStatementsSplitWithCommaLike_BuildsOrOfLikes(ByVal names As String, ByVal expected As String)
        Assert.Equal(expected, GetSQLStatementsSplitWithCommaLike(names, "roadName"))
    End Sub

    <Fact>
    Public Sub GridHeaders_NumberRows()
        ' AllowUserToAddRows is off so there is no new-row line, and the small height forces
        ' scrolling. Showing the form gives the grid a layout for the scroll assertion.
        Using f As New Windows.Forms.Form, dgv As New Windows.Forms.DataGridView With {.AllowUserToAddRows = False, .Height = 60}
            f.Controls.Add(dgv)
            dgv.Columns.Add("vno", "vno")
            For i As Integer = 1 To 6
                dgv.Rows.Add("v" & i)
            Next
            f.Show()
            dgv.Rows(1).HeaderCell.Value = "old"
            dgv.Rows(1).Visible = False
            ' Visible rows are numbered consecutively and hidden row 1 keeps "old".
            DisplayDatagridViewHeader(dgv)
            Assert.Equal("1,old,2,3,4,5", String.Join(",", dgv.Rows.Cast(Of Windows.Forms.DataGridViewRow).Select(Function(r) r.HeaderCell.Value)))
            DisplayDatagridViewRowHeader(dgv, 1)
            Assert.Equal("2", dgv.Rows(1).HeaderCell.Value)
            Assert.Equal(5, dgv.FirstDisplayedScrollingRowIndex)
            ' An index past the last row must not throw.
            DisplayDatagridViewRowHeader(dgv, 99)
        End Using
    End Sub

    <Fact>
    Public Sub RoundedRectPaths_HugTheRectangleWithRoundCorners()
        Dim rect As New Drawing.Rectangle(10, 10, 100, 50)
        Using p As Drawing.Drawing2D.GraphicsPath = CreateRoundedRectPath(rect, 20), p1 As Drawing.Drawing2D.GraphicsPath = CreateRoundedRectPath1(rect, 20)
            ' The first path's bounds reach one pixel beyond the rectangle on the left and top,
            ' and the second stays one pixel inside on the right and bottom.
            Assert.Equal(New Drawing.RectangleF(9, 9, 101, 51), p.GetBounds)
            Assert.Equal(New Drawing.RectangleF(9, 9, 99, 49), p1.GetBounds)
            For Each path In {p, p1}
                ' The centre is inside both paths, and the rounded corners exclude the two corner
                ' points.
                Assert.True(path.IsVisible(60, 35))
                Assert.False(path.IsVisible(10, 10))
                Assert.False(path.IsVisible(108, 58))
            Next
        End Using
        ' The caller's rectangle is unchanged by either call.
        Assert.Equal(New Drawing.Rectangle(10, 10, 100, 50), rect)
    End Sub

    <Fact>
    Public Sub AddTextToImage_StampsTextAndReturnsJpeg()
        Dim png() As Byte
        ' Builds a white 120x40 PNG in memory as the source image.
        Using bmp As New Drawing.Bitmap(120, 40), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp), ms As New IO.MemoryStream
            g.Clear(Drawing.Color.White)
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            png = ms.ToArray
        End Using
        ' Decodes the returned bytes and counts pixels with brightness below 0.5.
        Dim dark = Function(jpg() As Byte) As Integer
                       Using ms As New IO.MemoryStream(jpg), bmp As New Drawing.Bitmap(ms)
                           Dim n As Integer = 0
                           For x As Integer = 0 To bmp.Width - 1
                               For y As Integer = 0 To bmp.Height - 1
                                   If bmp.GetPixel(x, y).GetBrightness < 0.5 Then n += 1
                               Next
                           Next
                           Return n
                       End Using
                   End Function
        Dim stamped() As Byte = AddTextToImage(png, "京A12345", Drawing.Color.Black, 12)
        Dim blank() As Byte = AddTextToImage(png, "", Drawing.Color.Black)
        ' FF D8 is the JPEG start-of-image marker.
        Assert.Equal(New Byte() {&HFF, &HD8}, stamped.Take(2).ToArray)
        ' Empty text adds no dark pixels, and this call uses the default font size.
        Assert.Equal(0, dark(blank))
        Assert.True(dark(stamped) > 20)
        ' Bytes that are not an image make AddTextToImage return Nothing.
        Assert.Null(AddTextToImage(New Byte() {1, 2, 3}, "x", Drawing.Color.Black))
    End Sub
End Class
