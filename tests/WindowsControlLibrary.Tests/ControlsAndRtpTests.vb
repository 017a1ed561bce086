Imports System.Threading
Imports System.Windows.Forms
Imports WindowsControlLibrary.GBPlatform
Imports WindowsControlLibrary.RTCP
Imports WindowsControlLibrary.RTP

Public Class ControlsTests

    ''' <summary>
    ''' Hosts a control in a plain Form on an STA thread; records exceptions of the message loop and closes (and records)
    ''' any other window that opens, so a message box never blocks the run.
    ''' </summary>
    Public Class ControlHost
        ''' <summary>
        ''' Form that every hosted control is added to; watch_Tick closes every open window except
        ''' this one.
        ''' </summary>
        Public ReadOnly Form As New Form
        ''' <summary>
        ''' Exceptions raised through Application.ThreadException while this host's thread runs;
        ''' tests assert it is empty at the end.
        ''' </summary>
        Public ReadOnly Errors As New List(Of Exception)
        ''' <summary>
        ''' One entry per extra window closed by watch_Tick: the value of its msgbox_text field if
        ''' its type has one, otherwise its title.
        ''' </summary>
        Public ReadOnly Boxes As New List(Of String)
        ''' <summary>
        ''' WinForms timer created with the host, on the STA thread, so its Tick runs only while
        ''' that thread pumps messages (Pump or DoEvents).
        ''' </summary>
        Private WithEvents watch As New Windows.Forms.Timer With {.Interval = 50}

        ''' <summary>
        ''' Runs the whole test on a new STA thread, which WinForms needs. Assertion failures inside
        ''' body would otherwise be lost on that thread, so they are caught, carried out in failure
        ''' and rethrown on the calling thread.
        ''' </summary>
        Public Shared Sub Run(ByVal ctl As Func(Of Control), ByVal body As Action(Of ControlHost, Control))
            Dim failure As Exception = Nothing
            Dim t As New Thread(Sub()
                                    Dim h As New ControlHost
                                    ' Kept in a variable so the same delegate can be removed in
                                    ' the Finally block; a new lambda would not match and would
                                    ' not be removed.
                                    Dim onError As ThreadExceptionEventHandler = Sub(s, e) h.Errors.Add(e.Exception)
                                    AddHandler Application.ThreadException, onError
                                    Try
                                        ' Started before the control is built so a message box
                                        ' opened during construction or the first Show is also
                                        ' closed.
                                        h.watch.Start()
                                        Dim c As Control = ctl()
                                        h.Form.Controls.Add(c)
                                        h.Form.Show()
                                        ' Lets the control finish loading and painting before body
                                        ' inspects it.
                                        h.Pump()
                                        body(h, c)
                                    Catch ex As Exception
                                        failure = ex
                                    Finally
                                        h.watch.Stop()
                                        ' Close and Dispose run even when body throws, so the
                                        ' handler is removed and the thread can end within the
                                        ' Join timeout.
                                        h.Form.Close()
                                        h.Form.Dispose()
                                        RemoveHandler Application.ThreadException, onError
                                    End Try
                                End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ' Join waits at most 30 seconds; a thread stuck in a modal loop fails the test instead
            ' of hanging the run.
            Assert.True(t.Join(30000), "the control's thread did not end")
            ' Wrapped with the original kept as InnerException, so its stack trace from the STA
            ' thread is not lost.
            If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        End Sub

        ''' <summary>
        ''' Five DoEvents passes let messages posted by handlers of earlier messages also be
        ''' processed, including timer ticks.
        ''' </summary>
        Public Sub Pump()
            For i As Integer = 1 To 5
                Application.DoEvents()
            Next
        End Sub

        Public Function Find(Of T As Control)(ByVal name As String) As T
            ' Searches all nested children; Single throws when the name is missing or used twice,
            ' so a renamed control fails loudly.
            Return CType(Form.Controls.Find(name, True).Single, T)
        End Function

        Private Sub watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles watch.Tick
            ' OpenForms is copied to a list first because closing a form changes the collection
            ' during the loop.
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                If f IsNot Form Then
                    ' The field is looked up on the window's own runtime type; when no such
                    ' non-public instance field exists the window's Text is recorded instead.
                    Dim message = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    Boxes.Add(If(message Is Nothing, f.Text, message.GetValue(f)))
                    f.Close()
                End If
            Next
        End Sub
    End Class

    <Fact>
    Public Sub DatabasePanel_ShowsTheSettingsLockedAndHandsOnTrimmedValuesOnConfirm()
        ' Settings are written before the control is created so it shows them when it loads.
        SetLibrarySetting("appDbAddr", "127.0.0.1")
        SetLibrarySetting("appDbPort", 14330)
        SetLibrarySetting("appDbUsername", "sa")
        SetLibrarySetting("appDbPass", "pw")
        ControlHost.Run(Function() New UserControlDatabase,
            Sub(h, c)
                Dim panel = CType(c, UserControlDatabase)
                Dim got As dbCfg = Nothing, from As Object = Nothing
                AddHandler panel.valueChanged, Sub(s, e)
                                                   from = s
                                                   got = e
                                               End Sub
                ' Indices used below: 0 address, 1 port, 2 user name, 3 password.
                Dim boxes = {"TextBoxDBAddr", "TextBoxDBPort", "TextBoxDBUsername", "TextBoxDBPass"}.Select(Function(n) h.Find(Of TextBoxBase)(n)).ToList
                Assert.Equal({"127.0.0.1", "14330", "sa", "pw"}, boxes.Select(Function(b) b.Text))
                ' Fields start read-only; the button toggles between view and edit, with its
                ' caption changing between the two states.
                Assert.All(boxes, Sub(b) Assert.False(b.Enabled))

                Dim modi = h.Find(Of Button)("ButtonModi")
                modi.PerformClick()
                Assert.All(boxes, Sub(b) Assert.True(b.Enabled))
                Assert.Equal("确定", modi.Text)
                ' Leading and trailing spaces are added to check that only confirming trims them.
                boxes(0).Text = " 10.0.0.5 "
                boxes(2).Text = "admin "
                boxes(3).Text = "p w "
                h.Form.Refresh()
                h.Pump()
                ' The box still holds the untrimmed text after repaint and pumping, so trimming
                ' happens only when the values are handed on.
                Assert.Equal("p w ", boxes(3).Text)
                modi.PerformClick()

                ' The sender of valueChanged is the button, not the panel.
                Assert.Same(modi, from)
                ' Trim removes only outer spaces: "p w " becomes "p w", the inner space stays.
                Assert.Equal({"10.0.0.5", "admin", "p w"}, {got.DBAddr, got.DBUsername, got.DBPass})
                Assert.Equal(14330, got.DBPort)
                Assert.All(boxes, Sub(b) Assert.False(b.Enabled))
                Assert.Equal("修改", modi.Text)
                modi.PerformClick()
                ' An empty port, confirmed on the next click, is handed on as 0 rather than
                ' raising a message box or an exception.
                boxes(1).Text = ""
                h.Pump()
                modi.PerformClick()
                Assert.Equal(0, got.DBPort)
                h.Pump()
                Assert.Empty(h.Boxes)
                Assert.Empty(h.Errors)
            End Sub)
    End Sub

    <Fact>
    Public Sub GradientTablePanelAndForm_PaintTheirBackground()
        ' Smoke test only: drawing each control to a bitmap must not throw; no pixel is checked.
        For Each c As Control In {New MyControls.YTableLayoutPanel, New MyControls.YWinForm}
            c.Size = New Drawing.Size(120, 80)
            Using bmp As New Drawing.Bitmap(120, 80)
                c.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, 120, 80))
            End Using
            c.Dispose()
        Next
    End Sub

    Private Shared Function Vehicle(ByVal tid As String, ByVal vno As String, ByVal group As Integer, ByVal vsn As Integer) As ClassVehicleInfo
        Return New ClassVehicleInfo With {.TId = tid, .VehicleNO = vno, .GroupID = group, .Vsn = vsn}
    End Function

    Private Shared Function Show(ByVal l As IEnumerable(Of ClassPositionTree)) As String
        ' Turns a list of tree positions into "Tid/Vno/Vsn" items joined by ";", so one event is
        ' compared as one string.
        Return String.Join(";", l.Select(Function(p) p.Tid & "/" & p.Vno & "/" & p.Vsn))
    End Function

    <Fact>
    Public Sub VehiclePicker_ReportsTickedSelectAllAndSearchedVehicles()
        Dim groups As New List(Of ClassGroup) From {New ClassGroup With {.GroupID = 1, .GroupName = "一队"}, New ClassGroup With {.GroupID = 2, .GroupName = "二队"}}
        Dim vehicles As New List(Of ClassVehicleInfo) From {Vehicle("T1", "浙A11111", 1, 11), Vehicle("T2", "浙A22222", 1, 22), Vehicle("T3", "浙B33333", 2, 33)}
        Dim picker As UserControlPosition = Nothing
        ControlHost.Run(Function()
                            picker = New UserControlPosition
                            picker.SetGroupList(groups, vehicles)
                            Return picker
                        End Function,
            Sub(h, c)
                Dim ticked As New List(Of String), selected As New List(Of String)
                AddHandler picker.UserSelectVehicle, Sub(s, l) ticked.Add(Show(l))
                AddHandler picker.UserSelectChange, Sub(s, p) selected.Add(Show({p}))
                Dim tree = h.Find(Of TreeView)("TreeViewPosition")
                ' Groups become the top nodes in list order; each vehicle is placed under the node
                ' whose GroupID matches.
                Assert.Equal({"一队", "二队"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                Assert.Equal({"浙A11111", "浙A22222"}, tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))

                ' Ticking a single vehicle node raises UserSelectVehicle at once with just that
                ' vehicle.
                tree.Nodes(0).Nodes(0).Checked = True
                Assert.Equal("T1/浙A11111/11", ticked.Last)

                ticked.Clear()
                ' Select-all alone is not asserted; pressing OK then reports all three vehicles in
                ' group and list order.
                h.Find(Of CheckBox)("CheckBoxSelectAll").Checked = True
                h.Find(Of Button)("ButtonOk").PerformClick()
                Assert.Equal("T1/浙A11111/11;T2/浙A22222/22;T3/浙B33333/33", ticked.Last)
                Assert.Equal(3, picker.GetCheckedCount)

                ' Typing a partial plate selects the matching node in the second group and raises
                ' UserSelectChange once for it.
                h.Find(Of TextBox)("TextBoxSearchVno").Text = "B333"
                Assert.Same(tree.Nodes(1).Nodes(0), tree.SelectedNode)
                Assert.Equal({"T3/浙B33333/33"}, selected)

                ' Reloading with only the first two vehicles replaces the tree; OK then reports
                ' just those two.
                picker.SetGroupList(groups, vehicles.Take(2).ToList)
                h.Find(Of Button)("ButtonOk").PerformClick()
                Assert.Equal("T1/浙A11111/11;T2/浙A22222/22", ticked.Last)
                h.Find(Of TextBox)("TextBoxSearchVno").Text = "A222"
                ' "B333" now matches nothing, so no further UserSelectChange is raised and
                ' selected keeps only T3 then T2.
                h.Find(Of TextBox)("TextBoxSearchVno").Text = "B333"
                Assert.Equal({"T3/浙B33333/33", "T2/浙A22222/22"}, selected)
                Assert.Empty(h.Errors)
            End Sub)
    End Sub

    <Fact>
    Public Sub SoundChooser_ListsSelectsRaisesPicksAndPlaysTheWavOfTheCurrentDirectory()
        Dim player As UserControlSoundPlayer = Nothing
        Dim cwd As String = IO.Directory.GetCurrentDirectory
        ControlHost.Run(Function()
                            player = New UserControlSoundPlayer
                            Return player
                        End Function,
            Sub(h, c)
                Dim types = h.Find(Of ComboBox)("ComboBoxAlertType"), sounds = h.Find(Of ComboBox)("ComboBoxAlertSound")
                ' The type list holds every EnumGBAlarm name in declaration order; the sound list
                ' holds two entries.
                Assert.Equal([Enum].GetNames(GetType(EnumGBAlarm)), types.Items.Cast(Of String))
                Assert.Equal({"alert", "ring"}, sounds.Items.Cast(Of String))

                Dim picked As New List(Of String)
                AddHandler player.AlertTypeSelected, Sub(s, t) picked.Add(t.ToString)
                AddHandler player.AlertSoundSelected, Sub(s, a) picked.Add(a.ToString)
                player.SetAlertType(EnumGBAlarm.震动报警)
                player.SetAlertSound(EnumALertSoundType.ring)
                Assert.Equal({"震动报警", "ring"}, {CStr(types.SelectedItem), CStr(sounds.SelectedItem)})
                ' Selecting from code raises neither event; they follow only a committed
                ' selection.
                Assert.Empty(picked)
                ' SelectionChangeCommitted fires only for a user's choice, so its protected raiser
                ' is called through reflection to stand for one.
                Dim commit = GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                commit.Invoke(types, {EventArgs.Empty})
                commit.Invoke(sounds, {EventArgs.Empty})
                Assert.Equal({"震动报警", "ring"}, picked)

                Dim play = h.Find(Of Button)("ButtonPlay")
                Try
                    ' The sound path is resolved against the current directory, so it is pointed
                    ' at the library's output folder where Resources/ring.wav is present.
                    IO.Directory.SetCurrentDirectory(IO.Path.GetDirectoryName(GetType(UserControlSoundPlayer).Assembly.Location))
                    Assert.True(IO.File.Exists("Resources/ring.wav"))
                    play.PerformClick()
                    h.Pump()
                    Assert.Empty(h.Boxes)
                    ' From the temp folder the file cannot be found; the control reports it in one
                    ' message box, which the host closes and records.
                    IO.Directory.SetCurrentDirectory(IO.Path.GetTempPath)
                    play.PerformClick()
                    h.Pump()
                    Assert.Contains("ring.wav", Assert.Single(h.Boxes))
                Finally
                    ' The current directory is process-wide, so it is restored even if an
                    ' assertion fails.
                    IO.Directory.SetCurrentDirectory(cwd)
                End Try
                Assert.Empty(h.Errors)
            End Sub)
    End Sub
End Class

Public Class RtpGBTests

    Private Shared Function Frame(ByVal type As EnumGBVideoDataType, ByVal seq As UShort) As ClassRTPGB
        ' Builds one atomic-packet frame with fixed header values and a three-byte body; only the
        ' data type and sequence number vary.
        Return New ClassRTPGB With {.mFlag = 1, .ptFlag = 98, .packetSeq = seq, .simCard = "013912345678", .logicalChannelID = EnumGBAVLogicalChannelID.驾驶员,
            .dataType = type, .splitFlag = EnumGBVideoSplitFlag.原子包, .dateFlag = &H1020304050607UL, .lastIFrameInterval = 40, .lastFrameInterval = 20,
            .dataBody = {&HAA, &HBB, &HCC}}
    End Function

    <Fact>
    Public Sub IFrame_EncodesTheJT1078LayoutAndReadsBackEqual()
        Dim f = Frame(EnumGBVideoDataType.视频I帧, 258)
        Dim b = f.ToBytes
        ' Compared as the whole byte string so any change in field order, width or byte order is
        ' caught.
        Assert.Equal("30-31-63-64-81-E2-01-02-01-39-12-34-56-78-01-00-00-01-02-03-04-05-06-07-00-28-00-14-00-03-AA-BB-CC", BitConverter.ToString(b))
        Dim back As New ClassRTPGB
        Assert.True(back.FromBytes(b))
        ' Round trip checked through ToString, which compares every field at once.
        Assert.Equal(f.ToString, back.ToString)
    End Sub

    <Fact>
    Public Sub PassThroughData_CarriesNoTimeNorIntervals()
        Dim b = Frame(EnumGBVideoDataType.透传数据, 1).ToBytes
        ' Twelve bytes shorter than the I-frame encoding above for the same other fields, the
        ' width of the ULong time field plus two UShort intervals.
        Assert.Equal("30-31-63-64-81-E2-00-01-01-39-12-34-56-78-01-40-00-03-AA-BB-CC", BitConverter.ToString(b))
        Dim back As New ClassRTPGB
        Assert.True(back.FromBytes(b))
        Assert.Equal(EnumGBVideoDataType.透传数据, back.dataType)
        Assert.Equal(New Byte() {&HAA, &HBB, &HCC}, back.dataBody)
        ' A five-byte input is too short for a header, so FromBytes reports failure instead of
        ' throwing.
        Assert.False(New ClassRTPGB().FromBytes({&H30, &H31, &H63, &H65, &H81}))
    End Sub

    <Fact>
    Public Sub HighSequenceAndIntervals_ReadBackUnsigned()
        Dim f = Frame(EnumGBVideoDataType.视频P帧, 40000)
        f.lastIFrameInterval = 65000
        f.lastFrameInterval = 33000
        Dim back As New ClassRTPGB
        Assert.True(back.FromBytes(f.ToBytes))
        ' 40000, 65000 and 33000 are above Int16.MaxValue (32767); reading them as signed would
        ' give negative numbers.
        Assert.Equal({40000US, 65000US, 33000US}, {back.packetSeq, back.lastIFrameInterval, back.lastFrameInterval})
    End Sub
End Class

Public Class RtcpTests

    Private Shared Function Packet(ByVal rc As Integer, ByVal pt As Byte, ByVal body As IEnumerable(Of Byte)) As Byte()
        Dim b = body.ToArray
        ' Builds an RTCP packet: first byte is version 2 (&H80) with the count in the low bits,
        ' then the type, then the body length in 32-bit words as a big-endian 16-bit value.
        ' Example: a 288-byte body gives length 72, bytes 0 and 72.
        Return New Byte() {CByte(&H80 Or rc), pt, CByte(b.Length \ 4 >> 8), CByte((b.Length \ 4) And &HFF)}.Concat(b).ToArray
    End Function

    Private Shared Function Word(ByVal v As UInteger) As Byte()
        ' BitConverter gives host order, little-endian on common hosts; reversing yields the
        ' big-endian word RTCP carries.
        Return BitConverter.GetBytes(v).Reverse.ToArray
    End Function

    ''' <summary>
    ''' Sender report body: SSRC 1, eight NTP bytes, RTP time 160, 3 packets and 480 octets, then 24
    ''' bytes per report block. One block gives 4+8+12+24 = 48 bytes, as the test expects.
    ''' </summary>
    Private Shared Function SenderReport(ByVal blocks As Integer) As Byte()
        Dim body As New List(Of Byte)(Word(1))
        body.AddRange({&HE1, 2, 3, 4, 5, 6, 7, 8})
        body.AddRange(Word(160).Concat(Word(3)).Concat(Word(480)))
        For i As UInteger = 1 To CUInt(blocks)
            ' Each block: SSRC 100+i, fraction lost i, cumulative lost 0,1,2 read as 258, highest
            ' sequence 1000, jitter 5, and two zero words.
            body.AddRange(Word(100 + i).Concat({CByte(i), 0, 1, 2}).Concat(Word(1000)).Concat(Word(5)).Concat(Word(0)).Concat(Word(0)))
        Next
        Return Packet(blocks, 200, body)
    End Function

    ''' <summary>
    ''' SDES body is 4+2+3+2+4+1 = 16 bytes, a multiple of four; the final 0 ends the item list.
    ''' </summary>
    Private Shared ReadOnly Sdes As Byte() = Packet(1, 202, Word(7).Concat({1, 3}).Concat(Text.Encoding.UTF8.GetBytes("a@b")).Concat({2, 4}).Concat(Text.Encoding.UTF8.GetBytes("cam1")).Concat({0}))
    Private Shared ReadOnly Bye As Byte() = Packet(1, 203, Word(9))
    ''' <summary>
    ''' APP body is the SSRC plus four name bytes and four content bytes, 12 in all.
    ''' </summary>
    Private Shared ReadOnly App As Byte() = Packet(0, 204, Word(5).Concat(Text.Encoding.UTF8.GetBytes("GBV1ping")))

    ''' <summary>Feeds a datagram to one of the two managers; returns the packets raised (pt rc body-length) and the console lines.</summary>
    Private Shared Function Feed(ByVal datagram As Byte(), ByVal gb As Boolean, ByRef lines As String()) As List(Of String)
        ' Each raised packet is recorded as "pt rc body-length", the form the tests compare
        ' against.
        Dim raised As New List(Of String)
        Dim onPacket = Sub(h As ClassRtcpCommonHeader) raised.Add(String.Format("{0} {1} {2}", CInt(h.pt), h.rc, h.recData.Length))
        ' Console output is captured to check the printed fields; the Finally restores the old
        ' writer even if BatchRec throws.
        Dim old = Console.Out, sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            If gb Then
                Dim m As New ClassRtcpGBManager
                AddHandler m.RecEntirePacket, Sub(s, b, h) onPacket(h)
                m.BatchRec(datagram)
            Else
                Dim m As New ClassRtcpManager
                AddHandler m.RecEntirePacket, Sub(s, b, h) onPacket(h)
                m.BatchRec(datagram)
            End If
        Finally
            Console.SetOut(old)
        End Try
        ' Split at line feeds, dropping empty pieces, so a trailing newline adds no line.
        lines = sw.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Return raised
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BatchRec_RaisesEachPacketInOrderAndPrintsItsFields(ByVal gb As Boolean)
        Dim lines As String() = Nothing
        ' All four packets are concatenated into one datagram, so BatchRec must use each length
        ' field to find the next packet.
        Dim raised = Feed(SenderReport(1).Concat(Sdes).Concat(Bye).Concat(App).ToArray, gb, lines)
        Assert.Equal({"200 1 48", "202 1 16", "203 1 4", "204 0 12"}, raised)
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("rec SR ,ssrc:1, ntpTimeStamp:" & &HE102030405060708UL & ",rtcTimeStamp:160, senderPacketCount:3, senderOctectPacketCount:480, rtcpBasic.rc:1,reportList:ssrcResource:101,fractionLost:1,cumulativeLostNum:258,", lines(0))
        Assert.Equal("rec SDES ,ssrc:7, rtcpBasic.rc:1,reportList:itemType:RTCP_SDES_CNAME,itemLen:3,content:a@bitemType:RTCP_SDES_NAME,itemLen:4,content:cam1", lines(1))
        Assert.Equal("rec BYE ,ssrc:9, rtcpBasic.rc:1", lines(2))
        Assert.Equal("rec APP ,ssrc:5, appName:GBV1,appContent:ping", lines(3))
    End Sub

    <Fact>
    Public Sub BatchRec_TakesASenderReportLongerThan255BytesAndTheRestOfTheDatagram()
        Dim lines As String() = Nothing
        ' With 11 blocks the body is 24+11*24 = 288 bytes, so the length field's high byte is
        ' non-zero and the following BYE must still be found.
        Dim raised = Feed(SenderReport(11).Concat(Bye).ToArray, False, lines)
        Assert.Equal({"200 11 288", "203 1 4"}, raised)
        Assert.Contains("ssrcResource:111,fractionLost:11", lines(0))
    End Sub
End Class
