' Stand-in for SQL Server, used for running and testing the project here (not shipped).
' This file: the listener, TDS packets, the tokens of a response, and the TDS data types.
' Started as: mono SqlServerStub.exe PORT [schema or data .sql files or folders...]

Public Module TdsServer
    Public Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono SqlServerStub.exe PORT [sql files or folders...]")
            Environment.Exit(2)
        End If
        SqlEngine.Start()
        For Each a In args.Skip(1)
            SqlEngine.LoadPath(a)
        Next
        ' Binds only to the loopback address, whereas SQL Server listens on whichever interfaces
        ' it is configured for.
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServerStub listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf New TdsSession(client).Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Public Function ReadFull(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        Do While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    ''' <summary>One message: the packets up to the one with the end-of-message bit. Nothing at the end of the stream.</summary>
    Public Function ReadMessage(s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte, firstPacket = True
        Do
            If Not ReadFull(s, h, 8) Then Return Nothing
            If firstPacket Then
                type = h(0)
                status = h(1)
                firstPacket = False
            End If
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            If Not ReadFull(s, body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Public Sub SendMessage(s As Stream, type As Byte, data As Byte(), packetSize As Integer)
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = type
            p(1) = CByte(If(last, 1, 0))
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And &HFF)
            p(5) = 51
            p(6) = CByte(id And &HFF)
            Array.Copy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Module

Public Class RpcParam
    Public Name As String
    Public IsOutput As Boolean
    Public Type As TdsType
    Public Value As Object
End Class

Public Class TdsReader
    Public Data As Byte()
    Public Pos As Integer

    Public Sub New(d As Byte(), p As Integer)
        Data = d
        Pos = p
    End Sub

    Public Function B() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    ''' <summary>Little-endian unsigned integer of n bytes.</summary>
    Public Function UInt(n As Integer) As Long
        Dim v = 0L
        For k = n - 1 To 0 Step -1
            v = (v << 8) Or Data(Pos + k)
        Next
        Pos += n
        Return v
    End Function

    Public Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ''' <summary>A partially length-prefixed value: total length, chunks, a zero chunk. Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>The tokens of one response, sent as packets of type 4.</summary>
Public Class TdsResponse
    Public Buf As New MemoryStream
    Public Errors As New List(Of String)
    Private lastDone As Long = -1

    ''' <summary>
    ''' Every nvarchar column and the login use this one fixed collation, whereas SQL Server sends
    ''' each column's and each database's own collation.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H4, &H8, &HD0, &H0, &H0}

    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub Bytes(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub

    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(s As String)
        B(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3)
        U16(3 + 2 * (newValue.Length + oldValue.Length))
        B(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        B(&HE3)
        U16(3 + newValue.Length + oldValue.Length)
        B(type)
        B(newValue.Length)
        Bytes(newValue)
        B(oldValue.Length)
        Bytes(oldValue)
    End Sub

    Public Sub LoginAck()
        ' The TDS version, program name and server version are fixed here, whereas SQL Server
        ' answers with the TDS version it agreed on with the client and with its own build.
        Dim prog = "Microsoft SQL Server"
        B(&HAD)
        U16(10 + prog.Length * 2)
        B(1)
        Bytes({&H74, 0, 0, 4})
        BVarChar(prog)
        Bytes({15, 0, 7, &HD0})
    End Sub

    Public Sub WriteDone(token As Byte, status As Integer, curCmd As Integer, count As Long)
        lastDone = Buf.Length
        B(token)
        U16(status)
        U16(curCmd)
        I64(count)
    End Sub

    ''' <summary>The last DONE of a batch drops its MORE bit; a batch that ended otherwise gets a final DONE.</summary>
    Public Sub EndBatch()
        If lastDone >= 0 AndAlso lastDone + 13 = Buf.Length Then
            Dim a = Buf.GetBuffer()
            a(CInt(lastDone) + 1) = CByte(a(CInt(lastDone) + 1) And &HFE)
        Else
            WriteDone(&HFD, 0, 0, 0)
        End If
    End Sub

    Public Sub WriteReturnStatus(v As Integer)
        B(&H79)
        I32(v)
    End Sub

    Public Sub WriteError(ex As Exception)
        Dim msg = ex.Message, num = 50000
        If TypeOf ex Is TSqlError Then
            num = CType(ex, TSqlError).Number
        Else
            msg = msg.Replace(vbCr, "").Split({vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
            Dim known = {"no such table", "208", "no such column", "207", "constraint failed: UNIQUE", "2627", "UNIQUE constraint", "2627", "NOT NULL constraint", "515", "syntax error", "102"}
            For k = 0 To known.Length - 1 Step 2
                If msg.Contains(known(k)) Then num = CInt(known(k + 1))
            Next
        End If
        Errors.Add(msg)
        Dim server = "SqlServerStub"
        B(&HAA)
        U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        I32(num)
        B(1)
        B(16)
        U16(msg.Length)
        Bytes(Encoding.Unicode.GetBytes(msg))
        BVarChar(server)
        B(0)
        I32(1)
    End Sub

    Public Sub WriteResultSet(rs As ResultSet)
        Dim n = rs.Names.Count
        Dim types(n - 1) As TdsType
        Dim rows = rs.Rows.Select(Function(r) CType(r.Clone(), Object())).ToList()
        For i = 0 To n - 1
            Dim col = i
            ' Expression columns take their type from the values SQLite returned, so that type can
            ' differ from the one SQL Server would derive.
            types(i) = If(TdsType.FromTsql(rs.Types(i)), TdsType.FromValues(rows.Select(Function(r) r(col))))
            For Each r In rows
                r(i) = types(i).Convert(r(i))
            Next
            types(i).Widen(rows.Select(Function(r) r(col)))
        Next
        B(&H81)
        U16(n)
        For i = 0 To n - 1
            I32(0)
            U16(1)
            types(i).WriteInfo(Me)
            Dim name = rs.Names(i)
            BVarChar(If(name.Length > 128, name.Substring(0, 128), name))
        Next
        For Each r In rows
            B(&HD1)
            For i = 0 To n - 1
                types(i).WriteValue(Me, r(i))
            Next
        Next
    End Sub

    Public Sub WriteReturnValue(ordinal As Integer, name As String, t As TdsType, v As Object)
        B(&HAC)
        U16(ordinal)
        BVarChar(name)
        B(1)
        I32(0)
        U16(1)
        t.WriteInfo(Me)
        t.WriteValue(Me, t.Convert(v))
    End Sub

    Public Sub Send(s As Stream, packetSize As Integer)
        If Buf.Length > 0 Then SendMessage(s, 4, Buf.ToArray(), packetSize)
    End Sub
End Class

''' <summary>A TDS data type (always one of the nullable forms) with its value conversion and encoding.</summary>
Public Class TdsType
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, MONEYN As Byte = &H6E, DATETIMN As Byte = &H6F
    Public Const DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C, GUIDT As Byte = &H24, NVARCHAR As Byte = &HE7, VARBINARY As Byte = &HA5
    Public Code As Byte
    Public Size As Integer
    Public Prec As Byte
    Public Scale As Byte

    Public Sub New(code As Byte, size As Integer, Optional prec As Integer = 0, Optional scale As Integer = 0)
        Me.Code = code
        Me.Size = size
        Me.Prec = CByte(prec)
        Me.Scale = CByte(scale)
    End Sub

    ''' <summary>From a declared T-SQL type such as "nvarchar(50)" or "decimal(18,2)"; Nothing when unknown.</summary>
    Public Shared Function FromTsql(decl As String) As TdsType
        If String.IsNullOrEmpty(decl) Then Return Nothing
        Dim m = Regex.Match(decl.ToLowerInvariant(), "^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim name = m.Groups(1).Value, a = m.Groups(2).Value
        Dim len = If(a = "max" OrElse a = "-1", -1, If(a = "", 1, CInt(a)))
        Select Case name
            Case "int", "integer" : Return New TdsType(INTN, 4)
            Case "bigint" : Return New TdsType(INTN, 8)
            Case "smallint" : Return New TdsType(INTN, 2)
            Case "tinyint" : Return New TdsType(INTN, 1)
            Case "bit" : Return New TdsType(BITN, 1)
            Case "decimal", "numeric" : Return New TdsType(DECIMALN, 17, If(a = "", 18, Math.Min(38, len)), If(m.Groups(3).Value = "", 0, CInt(m.Groups(3).Value)))
            ' money and smallmoney go out as decimal(19,4) and decimal(10,4), not as SQL Server's
            ' money types.
            Case "money", "smallmoney" : Return New TdsType(DECIMALN, 17, If(name = "money", 19, 10), 4)
            Case "float" : Return New TdsType(FLTN, If(a <> "" AndAlso len <= 24, 4, 8))
            Case "real" : Return New TdsType(FLTN, 4)
            ' date, datetime2 and datetimeoffset are all sent as datetime here, whereas SQL Server
            ' uses a separate TDS type for each of them.
            Case "datetime", "date", "datetime2", "datetimeoffset" : Return New TdsType(DATETIMN, 8)
            Case "smalldatetime" : Return New TdsType(DATETIMN, 4)
            Case "uniqueidentifier" : Return New TdsType(GUIDT, 16)
            ' time and all the char types become nvarchar here, whereas SQL Server sends char and
            ' varchar as non-Unicode types and time as its own type.
            Case "char", "varchar", "nchar", "nvarchar", "sysname", "time"
                Return New TdsType(NVARCHAR, If(len < 0 OrElse len > 4000, -1, Math.Max(len, 1) * 2))
            ' text, ntext and xml become nvarchar(max), unlike the separate types SQL Server sends
            ' for them.
            Case "text", "ntext", "xml" : Return New TdsType(NVARCHAR, -1)
            Case "binary", "varbinary" : Return New TdsType(VARBINARY, If(len < 0 OrElse len > 8000, -1, len))
            ' image, timestamp and rowversion all become varbinary(max) here.
            Case "image", "timestamp", "rowversion" : Return New TdsType(VARBINARY, -1)
        End Select
        Return Nothing
    End Function

    ''' <summary>The type of an expression column, from the values SQLite gave.</summary>
    Public Shared Function FromValues(vals As IEnumerable(Of Object)) As TdsType
        Dim present = vals.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If present.Count = 0 Then Return New TdsType(NVARCHAR, 8000)
        If present.All(Function(v) TypeOf v Is Long) Then Return New TdsType(INTN, If(present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), 4, 8))
        If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return New TdsType(FLTN, 8)
        If present.All(Function(v) TypeOf v Is Byte()) Then Return New TdsType(VARBINARY, 8000)
        If present.All(Function(v) TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")) Then Return New TdsType(DATETIMN, 8)
        Return New TdsType(NVARCHAR, 8000)
    End Function

    ''' <summary>Grows a string or binary column so that its longest value fits.</summary>
    Public Sub Widen(vals As IEnumerable(Of Object))
        If Size < 0 OrElse (Code <> NVARCHAR AndAlso Code <> VARBINARY) Then Return
        For Each v In vals
            Dim n = If(TypeOf v Is String, CStr(v).Length * 2, If(TypeOf v Is Byte(), CType(v, Byte()).Length, 0))
            If n > 8000 Then
                Size = -1
                Return
            End If
            Size = Math.Max(Size, n)
        Next
    End Sub

    Public Shared Function ToLong(v As Object, Optional typeName As String = "int") As Long
        Try
            If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If s.ToLowerInvariant() = "true" Then Return 1
                If s.ToLowerInvariant() = "false" Then Return 0
                v = Decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
            End If
            Dim r = CLng(Math.Truncate(System.Convert.ToDecimal(v, CultureInfo.InvariantCulture)))
            Return If(typeName = "bit", If(r <> 0, 1L, 0L), r)
        Catch ex As Exception
            Throw New TSqlError(245, "Conversion failed when converting the value '" & ToStr(v) & "' to data type " & typeName & ".")
        End Try
    End Function

    Public Shared Function ToDouble(v As Object, Optional typeName As String = "float") As Double
        Try
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            If TypeOf v Is String Then Return Double.Parse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture)
            Return System.Convert.ToDouble(v, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Throw New TSqlError(8114, "Error converting data type nvarchar to " & typeName & ".")
        End Try
    End Function

    Public Shared Function ToStr(v As Object) As String
        If TypeOf v Is Date Then Return FormatDate(CDate(v))
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return System.Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A SQLite or parameter value as the .NET value this type encodes.</summary>
    Public Function Convert(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Select Case Code
            Case INTN
                Dim r = ToLong(v, Choose(Array.IndexOf({1, 2, 4, 8}, Size) + 1, "tinyint", "smallint", "int", "bigint"))
                Dim limit = If(Size = 8, Long.MaxValue, (1L << (Size * 8 - 1)) - 1)
                If r > limit OrElse r < If(Size = 1, 0, -limit - 1) Then Throw New TSqlError(8115, "Arithmetic overflow error converting expression to data type int.")
                Return r
            Case BITN : Return ToLong(v, "bit") <> 0
            Case FLTN : Return ToDouble(v)
            Case DECIMALN, NUMERICN
                If TypeOf v Is Long Then Return CDec(CLng(v))
                If TypeOf v Is Decimal Then Return CDec(v)
                Return CDec(ToDouble(v, "numeric"))
            Case DATETIMN
                Dim d = ParseDate(v)
                If Not d.HasValue Then Throw New TSqlError(241, "Conversion failed when converting date and/or time from character string.")
                Return d.Value
            Case GUIDT
                If TypeOf v Is Guid Then Return v
                If TypeOf v Is Byte() Then Return New Guid(CType(v, Byte()))
                Return Guid.Parse(ToStr(v))
            Case VARBINARY
                Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(ToStr(v)))
        End Select
        Return ToStr(v)
    End Function

    Public Sub WriteInfo(w As TdsResponse)
        w.B(Code)
        Select Case Code
            Case DECIMALN, NUMERICN
                w.B(17)
                w.B(Prec)
                w.B(Scale)
            Case NVARCHAR, VARBINARY
                w.U16(If(Size < 0, &HFFFF, Size))
                If Code = NVARCHAR Then w.Bytes(TdsResponse.Collation)
            Case Else
                w.B(Size)
        End Select
    End Sub

    Public Sub WriteValue(w As TdsResponse, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        If Code = NVARCHAR OrElse Code = VARBINARY Then
            If isNull Then
                If Size < 0 Then w.I64(-1) Else w.U16(&HFFFF)
                Return
            End If
            Dim b = If(Code = NVARCHAR, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
            If Size < 0 Then
                w.I64(b.Length)
                If b.Length > 0 Then w.I32(b.Length)
                w.Bytes(b)
                w.I32(0)
            Else
                w.U16(b.Length)
                w.Bytes(b)
            End If
            Return
        End If
        If isNull Then
            w.B(0)
            Return
        End If
        Select Case Code
            Case INTN
                w.B(Size)
                w.Bytes(BitConverter.GetBytes(CLng(v)).Take(Size).ToArray())
            Case BITN
                w.B(1)
                w.B(If(CBool(v), 1, 0))
            Case FLTN
                w.B(Size)
                If Size = 4 Then w.Bytes(BitConverter.GetBytes(CSng(v))) Else w.Bytes(BitConverter.GetBytes(CDbl(v)))
            Case DECIMALN, NUMERICN
                Dim d = Math.Round(CDec(v), Scale, MidpointRounding.AwayFromZero)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, Scale))))
                ' The decimal length is always 17 here, whereas SQL Server sends 5, 9, 13 or 17
                ' bytes depending on the precision.
                w.B(17)
                w.B(If(d < 0, 0, 1))
                w.I32(bits(0))
                w.I32(bits(1))
                w.I32(bits(2))
                w.I32(0)
            Case DATETIMN
                Dim d = CDate(v)
                If Size = 4 Then
                    Dim mins = CInt(Math.Round(d.TimeOfDay.TotalMinutes))
                    w.B(4)
                    w.U16(CInt((d.Date - #1/1/1900#).TotalDays) + mins \ 1440)
                    w.U16(mins Mod 1440)
                Else
                    Dim days = CInt((d.Date - #1/1/1900#).TotalDays)
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    If ticks >= 25920000 Then
                        days += 1
                        ticks = 0
                    End If
                    w.B(8)
                    w.I32(days)
                    w.I32(CInt(ticks))
                End If
            Case GUIDT
                w.B(16)
                w.Bytes(CType(v, Guid).ToByteArray())
        End Select
    End Sub

    ''' <summary>Reads a parameter's TYPE_INFO and value; the type comes back in its nullable form.</summary>
    Public Shared Function Read(r As TdsReader, ByRef v As Object) As TdsType
        Dim code = r.B()
        Dim fixedCodes = New Byte() {&H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3C, &H7A, &H3D, &H3A}
        Dim f = Array.IndexOf(fixedCodes, code)
        Dim t As TdsType
        Dim len As Integer
        If f >= 0 Then
            t = New TdsType({INTN, BITN, INTN, INTN, INTN, FLTN, FLTN, MONEYN, MONEYN, DATETIMN, DATETIMN}(f), {1, 1, 2, 4, 8, 4, 8, 8, 4, 8, 4}(f))
            v = ReadFixed(r, t.Code, t.Size)
            Return If(t.Code = MONEYN, New TdsType(DECIMALN, 17, 19, 4), t)
        End If
        Select Case code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDT
                t = New TdsType(code, r.B())
                len = r.B()
                v = If(len = 0, DBNull.Value, ReadFixed(r, code, len))
                If code = MONEYN Then t = New TdsType(DECIMALN, 17, 19, 4)
            Case DECIMALN, NUMERICN
                t = New TdsType(code, r.B(), r.B(), r.B())
                len = r.B()
                If len = 0 Then
                    v = DBNull.Value
                Else
                    Dim positive = r.B() = 1, mag = r.Bytes(len - 1)
                    Dim ints(3) As Integer
                    Buffer.BlockCopy(mag, 0, ints, 0, Math.Min(mag.Length, 12))
                    v = New Decimal(ints(0), ints(1), ints(2), Not positive, t.Scale)
                End If
            Case &H28, &H2A
                Dim scale = If(code = &H28, 0, r.B())
                t = New TdsType(DATETIMN, 8)
                len = r.B()
                If len = 0 Then
                    v = DBNull.Value
                Else
                    Dim ticks = If(code = &H28, 0L, r.UInt(len - 3) * CLng(Math.Pow(10, 7 - scale)))
                    v = Date.MinValue.AddDays(r.UInt(3)).AddTicks(ticks)
                End If
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF, &H22, &H23, &H63
                Dim isLong = code = &H22 OrElse code = &H23 OrElse code = &H63
                Dim max = If(isLong, r.I32(), r.U16())
                Dim coll = If(code = &HA7 OrElse code = &HAF OrElse code = &HE7 OrElse code = &HEF OrElse code = &H23 OrElse code = &H63, r.Bytes(5), Nothing)
                Dim raw As Byte()
                If max = &HFFFF AndAlso Not isLong Then
                    raw = r.Plp()
                Else
                    len = If(isLong, r.I32(), r.U16())
                    raw = If(len = -1 OrElse (Not isLong AndAlso len = &HFFFF), Nothing, r.Bytes(len))
                End If
                Dim binary = code = &HA5 OrElse code = &HAD OrElse code = &H22
                Dim unicode = code = &HE7 OrElse code = &HEF OrElse code = &H63
                t = New TdsType(If(binary, VARBINARY, NVARCHAR), If(isLong OrElse max = &HFFFF, -1, If(binary OrElse unicode, max, max * 2)))
                If raw Is Nothing Then
                    v = DBNull.Value
                ElseIf binary Then
                    v = raw
                Else
                    v = If(unicode, Encoding.Unicode, CollationEncoding(coll)).GetString(raw)
                End If
            Case &H1F
                t = New TdsType(NVARCHAR, 8000)
                v = DBNull.Value
            Case Else
                ' Parameter types that are not handled above, such as time, datetimeoffset and
                ' table-valued parameters, are refused with this error, whereas SQL Server accepts
                ' them.
                Throw New TSqlError(8009, "The SQL Server stand-in does not take parameters of TDS type 0x" & code.ToString("X2") & ".")
        End Select
        Return t
    End Function

    Private Shared Function ReadFixed(r As TdsReader, code As Byte, len As Integer) As Object
        Select Case code
            Case INTN
                Dim x = r.UInt(len)
                Select Case len
                    Case 1 : Return CByte(x)
                    Case 2 : Return CShort(If(x > Short.MaxValue, x - 65536, x))
                    Case 4 : Return CInt(If(x > Integer.MaxValue, x - 4294967296L, x))
                    Case Else : Return x
                End Select
            Case BITN : Return r.B() <> 0
            Case FLTN : Return If(len = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
            Case MONEYN
                If len = 4 Then Return r.I32() / 10000D
                Dim hi = CLng(r.I32())
                Return ((hi << 32) Or r.UInt(4)) / 10000D
            Case DATETIMN
                If len = 4 Then Return #1/1/1900#.AddDays(r.U16()).AddMinutes(r.U16())
                Dim days = r.I32()
                Return #1/1/1900#.AddDays(days).AddMilliseconds(Math.Round(r.UInt(4) * 10 / 3.0))
            Case Else
                Return New Guid(r.Bytes(16))
        End Select
    End Function

    Private Shared Function CollationEncoding(c As Byte()) As Encoding
        Try
            If c(4) <> 0 Then Return Encoding.GetEncoding(1252)
            Return Encoding.GetEncoding(New CultureInfo(CInt(c(0)) Or (CInt(c(1)) << 8) Or ((CInt(c(2)) And &HF) << 16)).TextInfo.ANSICodePage)
        Catch ex As Exception
            Return Encoding.UTF8
        End Try
    End Function
End Class
