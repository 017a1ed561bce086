Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Wraps one TCP socket with a name used in log entries. Connect opens the socket, Send writes
''' whole buffers under a lock, and Close shuts the socket down. The remote address properties read
''' the live socket. The byte Send and Close log failures instead of throwing, whereas Connect lets
''' connection errors reach the caller.
''' </summary>
Public Class TITCP
    ''' <summary>
    ''' Serialises senders so that frames from different threads never interleave on the stream.
    ''' </summary>
    Private ReadOnly sendLock As New Object

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Public Property Name As String
    Public Property Socket As Socket

    Public Sub Connect(ByVal host As String, ByVal port As Integer)
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        s.Connect(host, port)
        ' Socket is set only after Connect succeeds, so a failed attempt keeps the previous
        ' socket.
        Me.Socket = s
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return Socket IsNot Nothing AndAlso Socket.Connected
        End Get
    End Property

    Public ReadOnly Property socketHandle As IntPtr
        Get
            If Socket Is Nothing Then Return IntPtr.Zero
            Return Socket.Handle
        End Get
    End Property

    Public ReadOnly Property RemoteIP As String
        Get
            Dim ep As IPEndPoint = GetRemoteEndPoint()
            If ep Is Nothing Then Return ""
            Return ep.Address.ToString
        End Get
    End Property

    Public ReadOnly Property RemotePort As Integer
        Get
            Dim ep As IPEndPoint = GetRemoteEndPoint()
            If ep Is Nothing Then Return 0
            Return ep.Port
        End Get
    End Property

    Private Function GetRemoteEndPoint() As IPEndPoint
        Try
            If Socket Is Nothing Then Return Nothing
            ' A disposed socket throws here. Either that or an unconnected socket's Nothing
            ' endpoint makes the getters return "" and 0.
            Return CType(Socket.RemoteEndPoint, IPEndPoint)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Send(ByVal s As String) As Integer
        If s Is Nothing Then Return -1
        ' Text goes out as GBK bytes, and Nothing returns -1 without touching the socket.
        Return Send(Text.Encoding.GetEncoding("GBK").GetBytes(s))
    End Function

    Public Function Send(ByVal b() As Byte) As Integer
        Try
            If b Is Nothing OrElse Not Connected Then Return -1
            SyncLock sendLock
                Dim sent As Integer = 0
                ' Socket.Send may accept fewer bytes than asked, so the loop resends the remainder
                ' until all are written. The result is therefore b.Length, or -1 on failure.
                Do While sent < b.Length
                    sent += Socket.Send(b, sent, b.Length - sent, SocketFlags.None)
                Loop
                Return sent
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TITCP_Send:" & Name)
        End Try
        Return -1
    End Function

    Public Sub Close()
        Try
            If Socket IsNot Nothing Then
                If Socket.Connected Then Socket.Shutdown(SocketShutdown.Both)
                Socket.Close()
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TITCP_Close:" & Name)
        End Try
    End Sub
End Class
