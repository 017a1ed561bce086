' Sends strings over one asynchronous TCP client and buffers them in a shared queue while the link
' is down. SendData writes straight to the socket when connected and otherwise queues a
' tid/payload pair. On connect a one-second timer starts; each tick dequeues one pair and passes
' it back to SendData, so a backlog drains one item per second. The queue can be saved to and
' restored from a file beside the executable.
Imports ClassLibraryGB
Imports System.IO
Imports Newtonsoft.Json
Imports System.Timers
Imports System.ServiceProcess


Public Class ClassDataTransitManagerSingleServer

    Dim queueHashFile As String = My.Application.Info.DirectoryPath & "\sendQueue.mem"

    ''' <summary>
    ''' Pairs of tid and payload, capped by SendData at 100001 entries by dropping the oldest.
    ''' </summary>
    Dim sendQueqe As New Queue(Of KeyValuePair(Of String, String))
    Private ReadOnly sendQueueLock As New Object

    ''' <summary>
    ''' FileMode.Create overwrites any earlier snapshot, and the lock keeps the queue still while it
    ''' is written.
    ''' </summary>
    Public Sub SaveSendQueue()
        SyncLock sendQueueLock
            ModulePublicFunction.SaveMemFileFromQueue(queueHashFile, sendQueqe, "SaveSendQueue", FileMode.Create)
        End SyncLock
    End Sub

    Public Sub ReadSendQueue()
        Dim sendQ = ModulePublicFunction.ReadMemFile2QueueKeyValueString(queueHashFile)
        ' When the reader returns Nothing, the current queue is kept unchanged.
        If sendQ Is Nothing Then
            My.Application.Log.WriteEntry("读取缓存失败")
        Else
            sendQueqe = sendQ
            My.Application.Log.WriteEntry("读取缓存成功")
        End If

    End Sub

    Dim _tcpClient As ClassTcpClientAsync
    Private _writeLog As Boolean

    Public Sub New(ByVal writeLog As Boolean)
        _writeLog = writeLog
    End Sub

    Public Sub Init(ByVal itcpClient As ClassTcpClientAsync)
        Try
            _tcpClient = itcpClient
            ' Removing first keeps a repeated Init on the same client from subscribing the handler
            ' twice.
            RemoveHandler itcpClient.ConnectedState, AddressOf TcpClientConnectedState
            AddHandler itcpClient.ConnectedState, AddressOf TcpClientConnectedState
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassDataTransitManager_ Init")
        End Try
    End Sub

    Private Sub TcpClientConnectedState(ByVal sender As Object, ByVal cs As TcpClientConnState)
        Try
            Dim itcpClient As ClassTcpClientAsync
            itcpClient = CType(sender, ClassTcpClientAsync)
            Select Case cs.SocketConnState
                Case EnumConnectState.已连接
                    Dim cip As String
                    Dim cPort As Integer
                    cip = cs.Itcp.RemoteIp
                    cPort = cs.Itcp.RemotePort

                    sendTimer.Start()
                Case Else
                    sendTimer.Stop()
            End Select
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassDataTransitManager_ TcpClientConnectedState")
        End Try
    End Sub

    WithEvents sendTimer As New Timers.Timer(1000)

    Private Sub sendTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles sendTimer.Elapsed
        Try
            Dim keyValuePair As KeyValuePair(Of String, String)
            SyncLock sendQueueLock
                ' An empty queue stops the timer, which restarts only on the next connected event.
                If Not sendQueqe.Count > 0 Then
                    sendTimer.Stop()
                    Exit Sub
                End If
                keyValuePair = sendQueqe.Dequeue
            End SyncLock
            ' Sent outside the lock; if the link dropped meanwhile, SendData puts the pair back at
            ' the tail.
            SendData(keyValuePair.Key, keyValuePair.Value)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassDataTransitManager_ sendTimer_Elapsed")
        End Try
    End Sub

    Public Sub SendData(ByVal tid As String, ByVal smStr As String)
        Try
            If _tcpClient IsNot Nothing AndAlso _tcpClient.IsConnected Then
                _tcpClient.Send(smStr)
                If _writeLog Then My.Application.Log.WriteEntry(String.Format("{0}发送,smStr:{1}", tid, smStr))
            Else
                SyncLock sendQueueLock
                    ' Example: with 100001 queued, the oldest is dropped and the new pair brings
                    ' the count back to 100001.
                    If sendQueqe.Count > 100000 Then
                        sendQueqe.Dequeue()
                    End If
                    sendQueqe.Enqueue(New KeyValuePair(Of String, String)(tid, smStr))
                End SyncLock
                My.Application.Log.WriteEntry(String.Format("{0}未发送,smStr:{1}", tid, smStr))
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassDataTransitManager_ SendData" + ex.StackTrace)
        End Try
    End Sub

End Class
