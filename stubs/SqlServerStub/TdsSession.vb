' Stand-in for SQL Server, used for running and testing the project here (not shipped).
' This file: one client connection — PRELOGIN, LOGIN7, SQL batches, RPC requests, attention, transaction requests.

Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private packetSize As Integer = 4096
    Public LastIdentity As Object = DBNull.Value
    Public NoCount As Boolean

    Public Sub New(c As TcpClient)
        client = c
    End Sub

    Public Sub Run()
        Try
            Dim net = client.GetStream()
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(net, type, status)
                If msg Is Nothing Then Exit Do
                Dim resp As New TdsResponse, size = packetSize
                ' A reset only clears NoCount here, whereas SQL Server resets the whole session
                ' state, such as temporary tables and SET options.
                If (status And &H18) <> 0 AndAlso (type = 1 OrElse type = 3 OrElse type = 14) Then
                    resp.EnvChangeBytes(18, {}, {})
                    NoCount = False
                End If
                Select Case type
                    Case &H12 : PreLogin(resp)
                    Case &H10 : Login(msg, resp)
                    Case &H1
                        Dim off = HeadersLength(msg)
                        SyncLock SqlEngine.Lock
                            SqlEngine.RunBatch(Encoding.Unicode.GetString(msg, off, msg.Length - off), Me, resp)
                        End SyncLock
                    Case &H3 : Rpc(msg, resp)
                    ' Attention is only acknowledged and nothing is cancelled, unlike SQL Server,
                    ' which stops the running request.
                    Case &H6 : resp.WriteDone(SqlEngine.DoneTok, &H20, 0, 0)
                    Case &HE : Transaction(msg, resp)
                    Case Else : Exit Do
                End Select
                resp.Send(net, size)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Answers: version 15.0, encryption not supported (so no TLS follows), no instance, no MARS.</summary>
    Private Sub PreLogin(resp As TdsResponse)
        Dim options = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset = options.Length * 5 + 1
        For k = 0 To options.Length - 1
            resp.B(k)
            resp.B(offset >> 8)
            resp.B(offset And &HFF)
            resp.B(0)
            resp.B(options(k).Length)
            offset += options(k).Length
        Next
        resp.B(&HFF)
        For Each o In options
            resp.Bytes(o)
        Next
    End Sub

    Private Sub Login(msg As Byte(), resp As TdsResponse)
        ' The credentials in the login are ignored and every login succeeds; SQL Server checks
        ' them and fails the login when they are wrong.
        Dim r As New TdsReader(msg, 8)
        Dim asked = r.I32()
        r.Pos = 68
        Dim dbOffset = r.U16(), dbLength = r.U16()
        r.Pos = dbOffset
        Dim db = r.Str(dbLength)
        If db = "" Then db = "master"
        resp.EnvChange(1, db, "master")
        resp.EnvChangeBytes(7, TdsResponse.Collation, {})
        resp.EnvChange(2, "us_english", "")
        resp.LoginAck()
        If asked >= 512 AndAlso asked <= 32767 Then packetSize = asked
        resp.EnvChange(4, packetSize.ToString(), "4096")
        resp.WriteDone(SqlEngine.DoneTok, 0, 0, 0)
    End Sub

    Private Shared Function HeadersLength(msg As Byte()) As Integer
        If msg.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    ''' <summary>RPC requests: a procedure by name or id (10 = sp_executesql), option flags, then parameters; 0xFF or 0x80 separates requests.</summary>
    Private Sub Rpc(msg As Byte(), resp As TdsResponse)
        Dim r As New TdsReader(msg, HeadersLength(msg))
        Do While r.Pos < msg.Length
            Dim nameLength = r.U16()
            Dim name As String
            If nameLength = &HFFFF Then
                Dim id = r.U16()
                ' Only id 10 is mapped to a name; SQL Server also knows other ids, such as those
                ' of sp_execute and sp_prepexec.
                name = If(id = 10, "sp_executesql", "sp_procid" & id)
            Else
                name = r.Str(nameLength)
            End If
            r.U16()
            Dim ps As New List(Of RpcParam)
            Try
                Do While r.Pos < msg.Length AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80 AndAlso r.Data(r.Pos) <> &HFE
                    Dim p As New RpcParam With {.Name = r.Str(r.B())}
                    p.IsOutput = (r.B() And 1) <> 0
                    p.Type = TdsType.Read(r, p.Value)
                    ps.Add(p)
                Loop
            Catch ex As TSqlError
                resp.WriteError(ex)
                resp.WriteDone(SqlEngine.DoneProcTok, SqlEngine.DoneError, 0, 0)
                Return
            End Try
            Dim more = r.Pos < msg.Length
            If more Then r.Pos += 1
            SyncLock SqlEngine.Lock
                SqlEngine.RunRpc(name, ps, Me, resp, more)
            End SyncLock
        Loop
    End Sub

    ''' <summary>Transaction manager requests are acknowledged; the shared database does not isolate them.</summary>
    Private Sub Transaction(msg As Byte(), resp As TdsResponse)
        Dim r As New TdsReader(msg, HeadersLength(msg))
        Dim descriptor = BitConverter.GetBytes(CLng(Threading.Interlocked.Increment(transactionCount)))
        Select Case r.U16()
            Case 5 : resp.EnvChangeBytes(8, descriptor, {})
            Case 7 : resp.EnvChangeBytes(9, {}, descriptor)
            Case 8 : resp.EnvChangeBytes(10, {}, descriptor)
        End Select
        resp.WriteDone(SqlEngine.DoneTok, 0, 0, 0)
    End Sub

    Private Shared transactionCount As Integer
End Class
