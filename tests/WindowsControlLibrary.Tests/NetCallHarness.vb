Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports WindowsControlLibrary.Voice

''' <summary>
''' Hosts a ClassTaxiNetCallServer as the net-call program does: datagrams read on a loopback UdpClient go to
''' BatchRec, and what the server raises in NeedSendToTerminal goes out through a ClassUdpServer.
''' </summary>
Public Class NetCallHost
    Implements IDisposable
    ''' <summary>
    ''' ClassTaxiNetCallServer under test; replies it raises are sent from sender, so they leave
    ''' from a different port than the one apps send to.
    ''' </summary>
    Public ReadOnly Server As ClassTaxiNetCallServer
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Bound to an OS-chosen loopback port, which Port exposes for NetCallApp.
    ''' </summary>
    Private ReadOnly udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly sender As New ClassUdpServer(0)
    ''' <summary>
    ''' Set by Dispose before the sockets close, so ReadLoop treats the resulting exception as
    ''' shutdown.
    ''' </summary>
    Private stopped As Boolean

    Public Sub New(ByVal server As ClassTaxiNetCallServer)
        Me.Server = server
        Port = CType(udp.Client.LocalEndPoint, IPEndPoint).Port
        ' Each NeedSendToTerminal goes straight out to the address and port the server chose.
        AddHandler server.NeedSendToTerminal, Sub(s, ip, p, b) Me.sender.Send(b, ip, p)
        ' A background thread does not keep the test process alive if Dispose is never called.
        Dim t As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ReadLoop()
        While Not stopped
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                ' Blocks until a datagram arrives. Closing udp makes this throw, which is how the
                ' loop ends.
                Dim b As Byte() = udp.Receive(remote)
                ' The state object carries the socket and the sender's endpoint along with the
                ' bytes.
                Server.BatchRec(b, New UdpClientStateObject(udp, remote))
            Catch ex As Exception
                ' Exceptions after stop end the loop. Others, including any from BatchRec, are
                ' swallowed and reading continues.
                If stopped Then Return
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stopped = True
        udp.Close()
        sender.Close()
    End Sub
End Class

''' <summary>A frame of the app protocol: 7D7D sn cmd userType devType tidLen tid len content check 7E7E.</summary>
Public Class AppFrame
    Public Property Sn As UShort
    Public Property Cmd As EnumAppUdpCmd
    Public Property DeviceType As EnumAccessDeviceType
    Public Property Tid As String
    Public Property Content As Byte()

    ''' <summary>
    ''' Reads fixed offsets: sn at 2–3, cmd at 4, device type at 6, tid length at 7, tid from 8,
    ''' then a big-endian length and the content. Example: an 11-byte tid puts the length at 19–20
    ''' and the content from 21. Byte 5, the check byte and the 7E7E tail are not verified.
    ''' </summary>
    Public Shared Function Parse(ByVal b As Byte()) As AppFrame
        Dim tidLen As Integer = b(7)
        Dim len As Integer = b(8 + tidLen) * 256 + b(9 + tidLen)
        Dim content(len - 1) As Byte
        Array.Copy(b, 10 + tidLen, content, 0, len)
        Return New AppFrame With {.Sn = CUShort(b(2) * 256 + b(3)), .Cmd = CType(b(4), EnumAppUdpCmd), .DeviceType = CType(b(6), EnumAccessDeviceType),
            .Tid = Text.Encoding.ASCII.GetString(b, 8, tidLen), .Content = content}
    End Function

    Public Shared Function Build(ByVal sn As UShort, ByVal cmd As EnumAppUdpCmd, ByVal deviceType As EnumAccessDeviceType, ByVal tid As String, ByVal content As Byte()) As Byte()
        Dim tidBytes As Byte() = Text.Encoding.ASCII.GetBytes(tid)
        ' Header 7D7D, big-endian sn, command, a zero user type, device type and tid length.
        ' Example: sn 300 is written as 01 2C.
        Dim f As New List(Of Byte) From {&H7D, &H7D, CByte(sn >> 8), CByte(sn And &HFF), CByte(cmd), 0, CByte(deviceType), CByte(tidBytes.Length)}
        f.AddRange(tidBytes)
        f.Add(CByte(content.Length >> 8))
        f.Add(CByte(content.Length And &HFF))
        f.AddRange(content)
        ' A zero check byte, then the 7E7E tail.
        f.AddRange({0, &H7E, &H7E})
        Return f.ToArray
    End Function

    ''' <summary>The 2-byte big-endian word at i of the content.</summary>
    Public Function Word(ByVal i As Integer) As Integer
        ' Example: content bytes 01 2C give 300. Replies echo the request's sn here, which is how
        ' WaitFor matches.
        Return Content(i) * 256 + Content(i + 1)
    End Function
End Class

''' <summary>A passenger or driver app on a loopback UdpClient.</summary>
Public Class NetCallApp
    Implements IDisposable
    Public ReadOnly Tid As String
    Public ReadOnly DeviceType As EnumAccessDeviceType
    Private ReadOnly udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly serverPort As Integer
    ''' <summary>
    ''' Filled by ReadLoop and drained by WaitFor.
    ''' </summary>
    Private ReadOnly received As New BlockingCollection(Of AppFrame)
    ''' <summary>
    ''' Frames taken while waiting for another command, kept so later WaitFor calls still find them.
    ''' </summary>
    Private ReadOnly kept As New List(Of AppFrame)
    ''' <summary>
    ''' Increased before each send, so the first frame carries 101.
    ''' </summary>
    Private sn As Integer = 100
    Private stopped As Boolean

    Public Sub New(ByVal serverPort As Integer, ByVal tid As String, ByVal deviceType As EnumAccessDeviceType)
        Me.serverPort = serverPort
        Me.Tid = tid
        Me.DeviceType = deviceType
        Dim t As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ReadLoop()
        While Not stopped
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                ' A datagram that Parse cannot read throws, is swallowed, and reading continues.
                received.Add(AppFrame.Parse(udp.Receive(remote)))
            Catch ex As Exception
                If stopped Then Return
            End Try
        End While
    End Sub

    ''' <summary>Sends a frame and returns its serial number.</summary>
    Public Function Send(ByVal cmd As EnumAppUdpCmd, ByVal content As Byte()) As UShort
        sn += 1
        Dim b As Byte() = AppFrame.Build(CUShort(sn), cmd, DeviceType, Tid, content)
        udp.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, serverPort))
        Return CUShort(sn)
    End Function

    ''' <summary>
    ''' Sends the bytes exactly as given, with no framing.
    ''' </summary>
    Public Sub SendRaw(ByVal b As Byte())
        udp.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, serverPort))
    End Sub

    ''' <summary>The first frame received (earlier ones kept) with the command that matches, or Nothing after the wait.</summary>
    Public Function WaitFor(ByVal cmd As EnumAppUdpCmd, Optional ByVal match As Func(Of AppFrame, Boolean) = Nothing, Optional ByVal ms As Integer = 10000) As AppFrame
        ' Searches kept frames first, oldest first, then takes new frames in 100 ms slices until
        ' ms is used up. Frames that do not match go into kept. Returning Nothing on timeout lets
        ' tests prove silence with a short wait.
        Dim limit As Date = Now.AddMilliseconds(ms)
        SyncLock kept
            For Each f In kept
                If f.Cmd = cmd AndAlso (match Is Nothing OrElse match(f)) Then
                    ' Safe despite editing the list inside For Each, because the method returns
                    ' before the enumerator moves on.
                    kept.Remove(f)
                    Return f
                End If
            Next
        End SyncLock
        While Now < limit
            Dim f As AppFrame = Nothing
            If received.TryTake(f, 100) Then
                If f.Cmd = cmd AndAlso (match Is Nothing OrElse match(f)) Then Return f
                SyncLock kept
                    kept.Add(f)
                End SyncLock
            End If
        End While
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set before Close, so the exception this causes in ReadLoop ends the thread.
        stopped = True
        udp.Close()
    End Sub
End Class
