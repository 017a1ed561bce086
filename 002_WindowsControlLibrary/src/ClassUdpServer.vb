Imports System.Net
Imports System.Net.Sockets

Public Class ClassUdpServer
    Private ReadOnly udp As UdpClient

    Public Sub New(ByVal port As Integer)
        ' The socket is bound to the local port at construction. A port already in use makes the
        ' constructor throw, because nothing here catches it.
        udp = New UdpClient(port)
    End Sub

    ''' <summary>
    ''' Returns the number of bytes sent. Returns -1 for a null buffer or after any logged failure,
    ''' such as an ip that cannot be parsed.
    ''' </summary>
    Public Function Send(ByVal b() As Byte, ByVal ip As String, ByVal port As Integer) As Integer
        Try
            If b Is Nothing Then Return -1
            Return udp.Send(b, b.Length, New IPEndPoint(IPAddress.Parse(ip), port))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassUdpServer_Send")
        End Try
        Return -1
    End Function

    Public Sub Close()
        udp.Close()
    End Sub
End Class
