Namespace GBPlatform
    ''' <summary>
    ''' Reassembles 7E-delimited frames from a byte stream for each connection, unescapes them, and
    ''' raises RecEntireData once per complete frame. A partial frame stays buffered between calls.
    ''' </summary>
    Public Class ClassGBTerminalPacketManager
        Private Const HeadFlag As Byte = &H7E
        Private Const ReplaceFlag As Byte = &H7D
        ''' <summary>
        ''' One buffer per key: the TITCP, else other, else a shared sentinel object. Nothing
        ''' removes entries here, so the dictionary grows with each distinct key.
        ''' </summary>
        Private ReadOnly buffers As New Dictionary(Of Object, List(Of Byte))
        Private ReadOnly noConnectionKey As New Object

        Public Event RecEntireData(ByVal sender As Object, ByVal recBytes() As Byte, ByVal itcp As TITCP, ByVal trackManager As ClassTrackTidManager, ByVal oriData As Byte())

        Public Sub BatchRecDataPara(ByVal recBytes() As Byte, ByVal itcp As TITCP, ByVal other As Object, ByVal trackManager As ClassTrackTidManager)
            Try
                If recBytes Is Nothing Then Exit Sub
                Dim key As Object = itcp
                If key Is Nothing Then key = other
                If key Is Nothing Then key = noConnectionKey
                Dim frames As New List(Of Byte())
                Dim buf As List(Of Byte) = Nothing
                SyncLock buffers
                    If Not buffers.TryGetValue(key, buf) Then
                        buf = New List(Of Byte)
                        buffers.Add(key, buf)
                    End If
                    ' An empty buffer ignores bytes until it sees 7E, so leading noise is dropped.
                    ' A 7E closes a frame only when the buffer holds more than one byte; otherwise
                    ' it restarts the buffer, so 7E 7E counts as one start.
                    For Each b As Byte In recBytes
                        If b = HeadFlag Then
                            ' For example, 7E 01 02 7E 7E 03 yields the frame 7E 01 02 7E and
                            ' leaves 7E 03 buffered for the next call.
                            If buf.Count > 1 Then
                                buf.Add(b)
                                frames.Add(buf.ToArray)
                                buf.Clear()
                            Else
                                buf.Clear()
                                buf.Add(b)
                            End If
                        ElseIf buf.Count > 0 Then
                            buf.Add(b)
                        End If
                    Next
                End SyncLock
                ' Events are raised after the lock is released, so a handler can feed more data
                ' back in without deadlocking. The unescaped frame is also passed as the sender.
                For Each oriData As Byte() In frames
                    Dim frame() As Byte = UnEscape(oriData)
                    RaiseEvent RecEntireData(frame, frame, itcp, trackManager, oriData)
                Next
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchRecDataPara")
            End Try
        End Sub

        ''' <summary>
        ''' Drops the first and last bytes, then turns 7D 02 back into 7E and 7D 01 into 7D. A 7D
        ''' followed by any other byte is copied as it stands. For example, 7E 30 7D 02 31 7E
        ''' becomes 30 7E 31.
        ''' </summary>
        Private Function UnEscape(ByVal oriData() As Byte) As Byte()
            Dim r As New List(Of Byte)(oriData.Length)
            Dim i As Integer = 1
            While i < oriData.Length - 1
                ' An escape counts only when its second byte comes before the closing 7E.
                If oriData(i) = ReplaceFlag AndAlso i + 1 < oriData.Length - 1 Then
                    If oriData(i + 1) = 2 Then
                        r.Add(HeadFlag)
                        i += 2
                        Continue While
                    ElseIf oriData(i + 1) = 1 Then
                        r.Add(ReplaceFlag)
                        i += 2
                        Continue While
                    End If
                End If
                r.Add(oriData(i))
                i += 1
            End While
            Return r.ToArray
        End Function
    End Class
End Namespace
