Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports WindowsControlLibrary.Voice

''' <summary>
''' Hosts a ClassTaxiVoiceManager as the dispatch server does: each accepted loopback connection is a
''' TITCP whose reads go to BatchRec, with what BatchRec leaves in remainData put before the next read.
''' </summary>
Public Class TaxiVoiceHost
    Implements IDisposable
    Public ReadOnly Manager As ClassTaxiVoiceManager
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Port 0 lets the system choose a free port. The chosen port is read into Port right after
    ''' Start.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly dbStr As String
    ''' <summary>
    ''' Kept so that Dispose can close every accepted socket. Closing makes a blocked Receive throw,
    ''' and its ReadLoop then returns.
    ''' </summary>
    Private ReadOnly sockets As New ConcurrentBag(Of Socket)
    ''' <summary>
    ''' Set only by Dispose. Both loops check it between their blocking calls.
    ''' </summary>
    Private stopped As Boolean
    ''' <summary>
    ''' Passed unchanged to every BatchRec call. A test can change it before its terminals send
    ''' anything.
    ''' </summary>
    Public Property SmsProvider As EnumSmsProvider = EnumSmsProvider.中联绿森软件

    Public Sub New(ByVal manager As ClassTaxiVoiceManager, ByVal dbStr As String)
        Me.Manager = manager
        Me.dbStr = dbStr
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Gives each accepted socket its own background reading thread. Dispose's listener.Stop makes
    ''' AcceptSocket throw, and the Catch ends the loop.
    ''' </summary>
    Private Sub AcceptLoop()
        While Not stopped
            Try
                Dim s As Socket = listener.AcceptSocket()
                sockets.Add(s)
                Dim t As New Thread(Sub() ReadLoop(s)) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                Return
            End Try
        End While
    End Sub

    Private Sub ReadLoop(ByVal s As Socket)
        ' One TITCP per connection is handed to every BatchRec call for that socket, so the
        ' manager answers over the same terminal connection.
        Dim itcp As New TITCP("terminal") With {.Socket = s}
        Dim remain As Byte() = New Byte() {}
        Dim buf(8191) As Byte
        While Not stopped
            Dim n As Integer
            Try
                n = s.Receive(buf)
            Catch ex As Exception
                Return
            End Try
            If n = 0 Then Return
            ' The leftover bytes go first, then the new read. For example, 4 leftover bytes and 10
            ' received bytes give a 14-byte rec.
            Dim rec(remain.Length + n - 1) As Byte
            Array.Copy(remain, rec, remain.Length)
            Array.Copy(buf, 0, rec, remain.Length, n)
            ' Cleared before the call, so that whatever BatchRec puts into remain is exactly the
            ' tail to carry into the next read.
            remain = New Byte() {}
            Manager.BatchRec(rec, itcp, False, False, remain, 1, "smsUser", "smsPwd", "key", dbStr, SmsProvider)
            ' A Nothing left by BatchRec is treated as no leftover, so the copy above never reads
            ' from Nothing.
            If remain Is Nothing Then remain = New Byte() {}
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' stopped is set first, so any loop that gets past its blocking call after the closes
        ' below exits instead of reading again.
        stopped = True
        listener.Stop()
        For Each s In sockets
            Try
                s.Close()
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class

''' <summary>A dispatch terminal (driver set, console or call-transfer device) on a loopback socket.</summary>
Public Class VoiceTerminal
    Implements IDisposable
    Public ReadOnly Tid As String
    Public ReadOnly UserID As String
    Public ReadOnly Channel As Byte
    Private ReadOnly client As TcpClient
    ''' <summary>
    ''' ReadLoop adds each complete incoming frame here, and WaitFor takes frames from it. Frames
    ''' for other commands that WaitFor passes over are moved to kept.
    ''' </summary>
    Private ReadOnly frames As New BlockingCollection(Of Byte())
    Private ReadOnly kept As New List(Of Byte())

    Public Sub New(ByVal port As Integer, ByVal tid As String, ByVal userID As String, ByVal channel As Byte)
        Me.Tid = tid
        Me.UserID = userID
        Me.Channel = channel
        client = New TcpClient("127.0.0.1", port)
        Dim t As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Builds an outgoing frame in this order: 7E, the command, the terminal id padded to 20 digits
    ''' and the user id padded to 10 digits (both as BCD), the channel, the data length as two
    ''' bytes, the data, and 7F.
    ''' </summary>
    Public Shared Function Frame(ByVal cmd As EnumVoiceCmd, ByVal tid As String, ByVal userID As String, ByVal channel As Byte, ByVal data As Byte()) As Byte()
        Dim f As New List(Of Byte) From {&H7E, cmd}
        f.AddRange(ClassLibraryGB.ModulePacket.GetBCDArray(tid.PadLeft(20, "0"c)))
        f.AddRange(ClassLibraryGB.ModulePacket.GetBCDArray(userID.PadLeft(10, "0"c)))
        f.Add(channel)
        f.AddRange(ClassLibraryGB.ModulePacket.ConvertShortToArray(data.Length))
        f.AddRange(data)
        f.Add(&H7F)
        Return f.ToArray
    End Function

    Public Sub Send(ByVal cmd As EnumVoiceCmd, ByVal data As Byte())
        ' Sends with the terminal id, user id and channel given to the constructor.
        SendRaw(Frame(cmd, Tid, UserID, Channel, data))
    End Sub

    Public Sub SendRaw(ByVal b As Byte())
        client.GetStream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' Cuts the byte stream into incoming frames. The data length sits big-endian in bytes 3 and 4,
    ''' and each frame is six bytes longer than its data. For example, acc(3) = 0 and acc(4) = 3
    ''' make a 9-byte frame, and fewer bytes wait for the next read. The loop ends quietly when the
    ''' server closes the connection or the client is disposed.
    ''' </summary>
    Private Sub ReadLoop()
        Dim acc As New List(Of Byte)
        Dim buf(8191) As Byte
        Try
            While True
                Dim n As Integer = client.GetStream.Read(buf, 0, buf.Length)
                If n = 0 Then Exit While
                acc.AddRange(buf.Take(n))
                While acc.Count >= 6
                    Dim len As Integer = acc(3) * 256 + acc(4)
                    If acc.Count < len + 6 Then Exit While
                    frames.Add(acc.Take(len + 6).ToArray)
                    acc.RemoveRange(0, len + 6)
                End While
            End While
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The next frame with this command (others are kept for later), or Nothing after the wait.</summary>
    Public Function WaitFor(ByVal cmd As EnumVoiceCmd, Optional ByVal ms As Integer = 3000) As Byte()
        ' Frames set aside by earlier calls are searched first so none is lost. Returning right
        ' after Remove keeps the For Each from continuing over the changed list.
        SyncLock kept
            For Each f In kept
                If f(1) = cmd Then
                    kept.Remove(f)
                    Return f
                End If
            Next
        End SyncLock
        Dim limit As Date = Now.AddMilliseconds(ms)
        While Now < limit
            Dim f As Byte() = Nothing
            ' Each try waits at most 100 ms, so the deadline is checked often.
            If frames.TryTake(f, 100) Then
                If f(1) = cmd Then Return f
                SyncLock kept
                    kept.Add(f)
                End SyncLock
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>Sends and waits for the answer command; gives its result byte.</summary>
    Public Function Ask(ByVal cmd As EnumVoiceCmd, ByVal data As Byte(), ByVal answer As EnumVoiceCmd) As EnumVoiceCmdResult
        Send(cmd, data)
        ' The result byte is read from position 2 of the answer frame. A missing answer fails the
        ' test at once.
        Dim f As Byte() = WaitFor(answer)
        Assert.NotNull(f)
        Return CType(f(2), EnumVoiceCmdResult)
    End Function

    ''' <summary>
    ''' Drops the five head bytes and the end byte, so a 9-byte frame gives 3 body bytes.
    ''' </summary>
    Public Shared Function Body(ByVal f As Byte()) As Byte()
        Return f.Skip(5).Take(f.Length - 6).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the client makes the pending Read fail, which ends ReadLoop.
        client.Close()
    End Sub
End Class
