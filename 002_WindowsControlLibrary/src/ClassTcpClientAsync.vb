Imports System.Net.Sockets

''' <summary>
''' Connects a TCP socket asynchronously, hands it to Itcp once connected, and keeps one receive
''' pending to detect when the peer closes. ConnectedState is raised from socket callback threads
''' after connecting, on a connect failure and on a disconnect.
''' </summary>
Public Class ClassTcpClientAsync
    Public Event ConnectedState(ByVal sender As Object, ByVal cs As TcpClientConnState)

    Public Property Itcp As New TITCP("ClassTcpClientAsync")
    ''' <summary>
    ''' Reused by every receive. The received bytes are not read from it, and only the byte count
    ''' matters.
    ''' </summary>
    Private recBuffer(4095) As Byte

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return Itcp.Connected
        End Get
    End Property

    Public Sub Connect(ByVal host As String, ByVal port As Integer)
        Try
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            s.BeginConnect(host, port, AddressOf ConnectCallback, s)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTcpClientAsync_Connect")
            RaiseConnectedState(EnumConnectState.未连接)
        End Try
    End Sub

    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Dim s As Socket = ar.AsyncState
        Try
            s.EndConnect(ar)
            ' The socket is stored before the event is raised, so handlers that receive Itcp can
            ' already use it.
            Itcp.Socket = s
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTcpClientAsync_ConnectCallback")
            s.Close()
            RaiseConnectedState(EnumConnectState.未连接)
            Return
        End Try
        RaiseConnectedState(EnumConnectState.已连接)
        BeginReceive(s)
    End Sub

    Private Sub BeginReceive(ByVal s As Socket)
        Try
            s.BeginReceive(recBuffer, 0, recBuffer.Length, SocketFlags.None, AddressOf ReceiveCallback, s)
        Catch ex As Exception
            Disconnected(s)
        End Try
    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim s As Socket = ar.AsyncState
        Try
            ' A zero count means the peer closed the connection, and any receive error also ends
            ' in Disconnected.
            If s.EndReceive(ar) > 0 Then
                BeginReceive(s)
                Return
            End If
        Catch ex As Exception
        End Try
        Disconnected(s)
    End Sub

    Private Sub Disconnected(ByVal s As Socket)
        ' Comparing the sockets stops a callback from an older connection from closing one created
        ' by a later Connect.
        If Itcp.Socket Is s Then
            Itcp.Close()
            RaiseConnectedState(EnumConnectState.未连接)
        End If
    End Sub

    Private Sub RaiseConnectedState(ByVal state As EnumConnectState)
        RaiseEvent ConnectedState(Me, New TcpClientConnState With {.SocketConnState = state, .Itcp = Itcp})
    End Sub

    ''' <summary>
    ''' Delegates to Itcp.Send and returns its result.
    ''' </summary>
    Public Function Send(ByVal s As String) As Integer
        Return Itcp.Send(s)
    End Function
End Class
