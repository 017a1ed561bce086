Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Binds a shared UdpClient to one remote endpoint so replies go back to that sender. Send returns
''' the byte count from UdpClient.Send, or -1 for a Nothing buffer or a logged error.
''' </summary>
Public Class UdpClientStateObject
    Private ReadOnly udp As UdpClient
    Private ReadOnly remote As IPEndPoint

    Public Sub New(ByVal udp As UdpClient, ByVal remote As IPEndPoint)
        Me.udp = udp
        Me.remote = remote
    End Sub

    Public ReadOnly Property RemoteIp As String
        Get
            Return remote.Address.ToString
        End Get
    End Property

    Public ReadOnly Property RemotePort As Integer
        Get
            Return remote.Port
        End Get
    End Property

    Public Function Send(ByVal b() As Byte) As Integer
        Try
            If b Is Nothing Then Return -1
            Return udp.Send(b, b.Length, remote)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UdpClientStateObject_Send")
        End Try
        Return -1
    End Function
End Class
