Imports System.Data.SqlClient
Imports System.Threading
Imports WindowsControlLibrary.GBPlatform

Public Class PhotoTrackJobsFixture
    Implements IDisposable
    Public ReadOnly Sql As StandInProcess = StandInProcess.SqlServer("tests/WindowsControlLibrary.Tests/data/phototrack.sql")

    Public Function Open() As SqlConnection
        Dim c As New SqlConnection(Sql.ConnectionString)
        c.Open()
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class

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
            pm.InsertPhoto("T0002", {&HFF, &HD8, 1, &HFF, &HD9}, 113.65D, 34.76D, 42, 3, 2, conn, EnumMultiMediaType.图片, EnumGBMultiMediaFormatCode.JPEG, EnumGBMutiMediaEventCode.定时动作)
            Using cmd As New SqlCommand("INSERT INTO " & GetTableName(Now, EnumTableName.photos, EnumTableStoreType.byMonth) & " (VehicleSN, SystemTime, photo, mmType, mmFormat, mmSource) VALUES (2, @t, 0x09, 0, 0, 0)", conn)
                cmd.Parameters.AddWithValue("@t", t0.AddSeconds(-20))
                cmd.ExecuteNonQuery()
            End Using
            Dim any = pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 99, Nothing)
            Assert.Equal(2, any.Count)
            Dim p As ClassSendMsg = any(1)
            Assert.Equal({&HFF, &HD8, 1, &HFF, &HD9}, CType(p.Tag, Byte()))
            Assert.Equal("豫A10002 一车队 113.65 34.76 42 3 0 0 1", $"{p.Vno} {p.MyRemoteHostIP} {p.MyRecLongtitude:0.00} {p.MyRecLatitude:0.00} {p.MyRecSpeed} {p.MyRecInterval} {p.altitude} {p.MyRecAngel} {p.MyRemotePort}")
            Assert.Equal({CByte(9)}, CType(pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 0, Nothing).Single.Tag, Byte()))
            Assert.Equal(3, pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 3, Nothing).Single.MyRecInterval)
            Assert.Equal(2, pm.CmdGetPhotoDataByDate(conn, t0, t0, 99).Count)
            Assert.Equal(1, pm.DeletePhotoByVsnSystemTime(db.Sql.ConnectionString, 2, p.MyRecDate.AddMilliseconds(900)))
            Assert.Equal(0, pm.DeletePhotoByVsnSystemTime(db.Sql.ConnectionString, 2, p.MyRecDate.AddSeconds(2)))
            Assert.Equal({CByte(9)}, CType(pm.CmdGetPhotoDataByDate(2, conn, t0.AddMinutes(-1), t0.AddMinutes(1), 99, Nothing).Single.Tag, Byte()))

            Assert.Equal({CByte(3)}, CType(pm.CmdGetLastPhotoData(1, conn, 99).Tag, Byte()))
            Assert.Equal({CByte(2)}, CType(pm.CmdGetLastPhotoData(1, conn, 0).Tag, Byte()))
            Assert.Equal(1, pm.CmdGetLastPhotoData(1, conn, 1).MyRecInterval)
            Assert.Null(pm.CmdGetLastPhotoData(1, conn, 5))
        End Using
    End Sub
End Class

Public Class PhotoPacketJobsTests
    Private Const Tid As String = "T0001"

    Private Shared Function Pack(ByVal pm As ClassPhotoManager, ByVal camera As Integer, ByVal no As Integer, ByVal data As Byte()) As Byte()
        Return pm.Add(Tid, camera, 1, no, data, EmptyFlag.Empty, Now, 113.5D, 34.25D, 30, EnumMultiMediaType.图片, EnumGBMultiMediaFormatCode.JPEG, EnumGBMutiMediaEventCode.平台下发指令)
    End Function

    <Fact>
    Public Sub PhotoPackets_WholePhotoIsReportedAndSendBytesCarryThePacket()
        Dim pm As New ClassPhotoManager
        Dim whole As New List(Of String)
        AddHandler pm.RecEntirePhotoData, Sub(o, c) whole.Add($"{c.Terminalid} {c.CameraNo} {BitConverter.ToString(c.GetPhotoData)}")
        Dim sent As Byte() = Pack(pm, 1, 1, {&HFF, &HD8, 1, 2})
        Assert.Equal(15 + 1 + 1 + 2 + 2 + 4 + 4 + 4 + 2 + 8 + 3, sent.Length)
        Assert.Equal("T0001", Text.Encoding.ASCII.GetString(sent, 0, 15).TrimEnd(ChrW(0)))
        Assert.Equal({CByte(1), CByte(1), CByte(1), CByte(0), CByte(4), CByte(0), CByte(&HFF), CByte(&HD8), CByte(1), CByte(2)}, sent.Skip(15).Take(10).ToArray)
        Assert.Equal(113.5F, BitConverter.ToSingle(sent, 25))
        Assert.Equal(34.25F, BitConverter.ToSingle(sent, 29))
        Assert.Equal(30, BitConverter.ToUInt16(sent, 33))
        Assert.InRange(Date.FromBinary(BitConverter.ToInt64(sent, 35)), Now.AddSeconds(-2), Now)
        Assert.Equal({CByte(0), CByte(0), CByte(0)}, sent.Skip(43).ToArray)
        Assert.Empty(whole)
        Pack(pm, 1, 2, {3, 4})
        Pack(pm, 1, 2, {3, 4})
        Pack(pm, 1, 3, {5, &HFF, &HD9})
        Assert.Equal({"T0001 1 FF-D8-01-02-03-04-05-FF-D9"}, whole.ToArray)
        Assert.Equal(0, pm.GetCameraListCount)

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
        pmNow.CheckResendPhoto(Tid, 4, 0)
        pmNow.CheckResendPhoto(Tid, 9, 0)

        Dim has = Function(s As String)
                      SyncLock log
                          Return log.Contains(s)
                      End SyncLock
                  End Function
        Dim sw As Stopwatch = Stopwatch.StartNew
        Try
        While Not has("resend 3 2") AndAlso sw.Elapsed.TotalSeconds < 5
            Thread.Sleep(50)
        End While
        Pack(pm, 3, 2, {2})
        While Not has("error 1") AndAlso sw.Elapsed.TotalSeconds < 45
            Thread.Sleep(200)
        End While
        SyncLock log
            Assert.Equal({"resend 2 2", "resend 2 2", "resend 2 2", "resend 2 2", "photo 2 FF-D8-01-FF-D9"}, log.Where(Function(s) s.Contains(" 2 ")).ToArray)
            Assert.Equal({"resend 3 2", "photo 3 FF-D8-01-02-FF-D9"}, log.Where(Function(s) s.Contains(" 3 ")).ToArray)
            Assert.Equal({"photo 1 FF-D8-01-02", "error 1"}, log.Where(Function(s) s.EndsWith(" 1") OrElse s.StartsWith("photo 1")).ToArray)
        End SyncLock
        Assert.InRange(sw.Elapsed.TotalSeconds, 30, 42)
        Assert.Equal(0, pm.GetCameraListCount)
        Assert.Equal({"resend 4 3"}, asked.ToArray)
        Assert.Equal(1, pmNow.GetCameraListCount)
        Finally
            CType(GetType(ClassPhotoManager).GetProperty("timerCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(pm), Timers.Timer).Stop()
        End Try
    End Sub
End Class
