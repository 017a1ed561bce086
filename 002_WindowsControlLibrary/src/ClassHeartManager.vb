''' <summary>
''' 定时发送心跳的类
''' </summary>
''' <remarks></remarks>
Public Class ClassHeartManager
    Implements IDisposable

    '实现IDisposable接口来释放托管及非托管资源
    Protected disposed As Boolean = False
    ''' <summary>
    ''' When True, every tick writes the sent bytes to the application log.
    ''' </summary>
    Private isWriteLog As Boolean

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread and repeats every Interval until
    ''' it is stopped, so sends run off the creating thread.
    ''' </summary>
    Private WithEvents myHeartTimer As New Timers.Timer

    ''' <summary>
    ''' 发送心跳使用的tcpclient
    ''' </summary>
    ''' <remarks></remarks>
    Dim sendTcp As TITCP

#Region "IDisposable 接口"
    ' IDisposable
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' The timer is stopped before it is released so no further ticks call Send.
                myHeartTimer.Stop()
                myHeartTimer.Dispose()
                Array.Resize(heartBytes, 0)
                heartBytes = Nothing
                myHeartTimer = Nothing

            End If

        End If
        Me.disposed = True
    End Sub
#End Region

    ''' <summary>
    ''' Each constructor replaces this placeholder with the heartbeat payload.
    ''' </summary>
    Private heartBytes(0) As Byte

    ''' <summary>
    ''' 新建一个发送心跳的类
    ''' </summary>
    ''' <param name="clientTcp"></param>
    ''' <param name="ch"></param>
    ''' <param name="time"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal clientTcp As TITCP, ByVal ch As ClassHeart, ByVal time As Integer, Optional ByVal writeLog As Boolean = False)
        Try
            Array.Resize(heartBytes, 0)
            Me.sendTcp = clientTcp
            heartBytes = ch.ToBytes
            With myHeartTimer
                ' time is in milliseconds. A value of zero or less makes the Interval setter
                ' throw, which is logged and leaves the timer disabled, so no heartbeat is sent.
                .Interval = time
                .Enabled = True
            End With
            Me.isWriteLog = writeLog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHeartManager_New")
        End Try

    End Sub
    Public Sub New(ByVal clientTcp As TITCP, ByVal hb() As Byte, ByVal time As Integer, Optional ByVal writeLog As Boolean = False)
        Try
            Array.Resize(heartBytes, 0)
            Me.sendTcp = clientTcp
            ' The caller's array is kept by reference, so later changes to it alter every
            ' following heartbeat.
            heartBytes = hb

            With myHeartTimer
                .Interval = time
                .Enabled = True
            End With
            Me.isWriteLog = writeLog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHeartManager_New1")
        End Try

    End Sub

    Private Sub myHeartTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles myHeartTimer.Elapsed
        Try
            ' A failed send is only logged. The timer keeps running, so the next tick tries again.
            sendTcp.Send(heartBytes)
            ' Logs the payload as hex bytes and as UTF-8 text.
            If isWriteLog Then My.Application.Log.WriteEntry("发送心跳-" & BitConverter.ToString(heartBytes) & "UTF8内容：" & System.Text.Encoding.UTF8.GetString(heartBytes))

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "myHeartTimer_Elapsed")
        End Try
    End Sub
End Class
