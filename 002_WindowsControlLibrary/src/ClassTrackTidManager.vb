Imports System.Collections.Concurrent

Public Class ClassTrackTidManager
    ''' <summary>
    ''' Maps each terminal id to the connections watching it. Each list is guarded by locking the
    ''' list itself, not the dictionary, so different tids never contend.
    ''' </summary>
    Private ReadOnly trackers As New ConcurrentDictionary(Of String, List(Of TITCP))

    Public Sub SetTrack(ByVal tid As String, ByVal itcp As TITCP)
        Try
            If tid Is Nothing OrElse itcp Is Nothing Then Exit Sub
            ' GetOrAdd may run the factory more than once under contention, but every caller gets
            ' the one stored list. Adding the same connection twice leaves one entry.
            Dim l As List(Of TITCP) = trackers.GetOrAdd(tid, Function(k) New List(Of TITCP))
            SyncLock l
                If Not l.Contains(itcp) Then l.Add(itcp)
            End SyncLock
            itcp.Send(String.Format("开始追踪:{0}", tid))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTrackTidManager_SetTrack")
        End Try
    End Sub

    Public Sub BatchTrack(ByVal tid As String, ByVal data() As Byte)
        Try
            Dim l As List(Of TITCP) = Nothing
            If tid Is Nothing OrElse data Is Nothing OrElse Not trackers.TryGetValue(tid, l) Then Exit Sub
            ' The text is built once, outside the lock. For example, bytes 7E 02 for tid "A"
            ' produce "A:7E 02".
            Dim s As String = String.Format("{0}:{1}", tid, BitConverter.ToString(data).Replace("-", " "))
            SyncLock l
                ' Disconnected watchers are dropped only here, so a tid's list shrinks only when
                ' data for that tid arrives.
                l.RemoveAll(Function(t) Not t.Connected)
                For Each t As TITCP In l
                    t.Send(s)
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTrackTidManager_BatchTrack")
        End Try
    End Sub
End Class
