' Stand-in for SQL Server, used for running and testing the project here (not shipped).
' This file runs T-SQL batches and stored procedures on one shared in-memory SQLite database.

Public Class TSqlError
    Inherits Exception
    Public Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of String)
    Public Rows As New List(Of Object())
End Class

Public Class Stmt
    Public Kind As String
    Public Toks As List(Of Tok)
    Public Body As List(Of Stmt)
    Public ThenS As Stmt
    Public ElseS As Stmt
End Class

Public Class ProcParam
    Public Name As String
    Public Type As String
    Public DefaultToks As List(Of Tok)
    Public IsOutput As Boolean
End Class

Public Class Proc
    Public Name As String
    Public Params As New List(Of ProcParam)
    Public Body As List(Of Stmt)
End Class

Public Class ExecContext
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public VarTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Session As TdsSession
    Public Resp As TdsResponse
    Public InProc As Boolean
    Public Returned As Boolean
    Public ReturnStatus As Integer
    Public RowCount As Long
    Public NoCount As Boolean
End Class

Public Module SqlEngine
    Public ReadOnly Lock As New Object
    Public Db As SqliteConnection
    Public Procs As New Dictionary(Of String, Proc)(StringComparer.OrdinalIgnoreCase)

    Public Const DoneTok As Byte = &HFD, DoneProcTok As Byte = &HFE, DoneInProcTok As Byte = &HFF
    Public Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10

    Public Sub Start()
        For Each f In {GetType(FnLEN), GetType(FnDATEDIFF), GetType(FnDATEADD), GetType(FnTSQL_LEFT), GetType(FnTSQL_RIGHT), GetType(FnTSQL_CONVERT), GetType(FnTSQL_CONVERT3)}
            SqliteFunction.RegisterFunction(f)
        Next
        ' The database exists only in memory, on one connection shared by every session. All
        ' sessions see the same data, and all of it is lost when the process ends, unlike SQL
        ' Server.
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
    End Sub

    ''' <summary>Loads *.sql files: a file, or a folder's files sorted by name.</summary>
    Public Sub LoadPath(path As String)
        Dim files = If(Directory.Exists(path), Directory.GetFiles(path, "*.sql").OrderBy(Function(f) IO.Path.GetFileName(f), StringComparer.OrdinalIgnoreCase).ToArray(), {path})
        For Each f In files
            Dim resp As New TdsResponse
            RunBatch(File.ReadAllText(f), New TdsSession(Nothing), resp)
            For Each e In resp.Errors
                Console.Error.WriteLine("SqlServerStub: " & IO.Path.GetFileName(f) & ": " & e)
            Next
        Next
    End Sub

    ''' <summary>Runs each GO-separated part; CREATE PROCEDURE is kept, anything else is run. An error ends its part only.</summary>
    Public Sub RunBatch(sql As String, s As TdsSession, resp As TdsResponse)
        ' The batch is split on GO here, while SQL Server itself rejects GO inside a batch. A
        ' repeat count after GO is matched but the part still runs once, unlike SQL Server tools,
        ' which repeat the batch that many times.
        For Each piece In Regex.Split(sql, "^\s*GO\s*(?:\d+\s*)?(?:--.*)?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim ctx As New ExecContext With {.Session = s, .Resp = resp, .NoCount = s.NoCount}
            Try
                Dim toks = Tokenize(piece)
                If IsProcDefinition(toks) Then
                    DefineProc(toks)
                Else
                    ExecBlock(ParseAll(toks), ctx)
                End If
            Catch ex As Exception
                resp.WriteError(ex)
                resp.WriteDone(DoneTok, DoneError Or DoneMore, 0, 0)
            End Try
        Next
        resp.EndBatch()
    End Sub

    Public Sub RunRpc(name As String, ps As List(Of RpcParam), s As TdsSession, resp As TdsResponse, more As Boolean)
        Dim ctx As New ExecContext With {.Session = s, .Resp = resp, .InProc = True, .NoCount = s.NoCount}
        Dim outNames As New Dictionary(Of Integer, String)
        Try
            ' Only the last dotted part names the procedure, so schema and database prefixes are
            ' ignored. In SQL Server those prefixes select which procedure runs.
            name = name.Split("."c).Last().Trim("["c, "]"c)
            If name.ToLowerInvariant() = "sp_executesql" Then
                Dim declNames As New List(Of String)
                If ps.Count > 1 AndAlso TypeOf ps(1).Value Is String Then
                    Dim decl = Tokenize(CStr(ps(1).Value))
                    For Each d In SplitCommas(decl, 0, decl.Count)
                        If d.Count = 0 Then Continue For
                        declNames.Add(d(0).Text)
                        ctx.VarTypes(d(0).Text) = String.Concat(d.Skip(1).TakeWhile(Function(x) Not x.Isw("OUTPUT", "OUT", "=")).Select(Function(x) x.Text)).ToLowerInvariant()
                    Next
                End If
                For k = 2 To ps.Count - 1
                    Dim nm = If(ps(k).Name <> "", ps(k).Name, If(k - 2 < declNames.Count, declNames(k - 2), "@p" & k))
                    ctx.Vars(nm) = ps(k).Value
                    If ps(k).IsOutput Then outNames(k) = nm
                Next
                ExecBlock(ParseAll(Tokenize(CStr(ps(0).Value))), ctx)
            Else
                Dim p = FindProc(name)
                Dim args = ps.Select(Function(x) New KeyValuePair(Of String, Object)(x.Name, x.Value)).ToList()
                Dim c = CallProc(p, args, ctx)
                ctx.ReturnStatus = c.ReturnStatus
                For k = 0 To ps.Count - 1
                    If ps(k).IsOutput Then
                        Dim nm = If(ps(k).Name <> "", ps(k).Name, If(k < p.Params.Count, p.Params(k).Name, ""))
                        ctx.Vars(nm) = If(c.Vars.ContainsKey(nm), c.Vars(nm), DBNull.Value)
                        outNames(k) = nm
                    End If
                Next
            End If
            resp.WriteReturnStatus(ctx.ReturnStatus)
            For Each kv In outNames
                resp.WriteReturnValue(kv.Key, kv.Value, ps(kv.Key).Type, ctx.Vars(kv.Value))
            Next
            resp.WriteDone(DoneProcTok, If(more, DoneMore, 0), 0, 0)
        Catch ex As Exception
            resp.WriteError(ex)
            resp.WriteDone(DoneProcTok, DoneError Or If(more, DoneMore, 0), 0, 0)
        End Try
    End Sub

    Private Function FindProc(name As String) As Proc
        Dim p As Proc = Nothing
        If Not Procs.TryGetValue(name, p) Then Throw New TSqlError(2812, "Could not find stored procedure '" & name & "'.")
        Return p
    End Function

    Private Function IsProcDefinition(t As List(Of Tok)) As Boolean
        Dim k = If(t.Count > 2 AndAlso t(1).Isw("OR"), 3, 1)
        Return t.Count > k AndAlso t(0).Isw("CREATE", "ALTER") AndAlso t(k).Isw("PROC", "PROCEDURE")
    End Function

    ''' <summary>CREATE PROCEDURE name @p type [= default] [OUTPUT], ... AS body</summary>
    Private Sub DefineProc(t As List(Of Tok))
        Dim k = If(t(1).Isw("OR"), 4, 2)
        Dim p As New Proc With {.Name = t(k).Text}
        k += 1
        Do While k + 1 < t.Count AndAlso t(k).IsOp(".")
            p.Name = t(k + 1).Text
            k += 2
        Loop
        Dim asAt = k, depth = 0
        Do While asAt < t.Count AndAlso Not (depth = 0 AndAlso t(asAt).Isw("AS"))
            If t(asAt).IsOp("(") Then depth += 1
            If t(asAt).IsOp(")") Then depth -= 1
            asAt += 1
        Loop
        Dim from = k, upto = asAt
        If from < upto AndAlso t(from).IsOp("(") AndAlso CloseOf(t, from) = upto - 1 Then
            from += 1
            upto -= 1
        End If
        Dim w = t.FindIndex(from, Function(x) x.Isw("WITH"))
        ' Procedure options after WITH are dropped, so they have no effect here, unlike SQL
        ' Server.
        If w >= 0 AndAlso w < upto Then upto = w
        For Each d In SplitCommas(t, from, upto)
            If d.Count = 0 Then Continue For
            Dim pp As New ProcParam With {.Name = d(0).Text}
            Dim eq = d.FindIndex(Function(x) x.IsOp("="))
            pp.IsOutput = d.Any(Function(x) x.Isw("OUTPUT", "OUT"))
            Dim typeToks = d.Skip(1).SkipWhile(Function(x) x.Isw("AS")).TakeWhile(Function(x) Not x.IsOp("=") AndAlso Not x.Isw("OUTPUT", "OUT", "READONLY", "AS"))
            pp.Type = String.Concat(typeToks.Select(Function(x) x.Text)).ToLowerInvariant()
            If eq > 0 Then pp.DefaultToks = d.Skip(eq + 1).TakeWhile(Function(x) Not x.Isw("OUTPUT", "OUT", "READONLY")).ToList()
            p.Params.Add(pp)
        Next
        p.Body = ParseAll(t.GetRange(asAt + 1, t.Count - asAt - 1))
        ' An existing procedure with the same name is replaced silently, and ALTER creates a
        ' procedure that does not exist yet. SQL Server raises an error in both cases.
        Procs(p.Name) = p
    End Sub

    Private Function CallProc(p As Proc, args As List(Of KeyValuePair(Of String, Object)), parent As ExecContext) As ExecContext
        Dim c As New ExecContext With {.Session = parent.Session, .Resp = parent.Resp, .InProc = True, .NoCount = parent.NoCount}
        Dim given As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim pos = 0
        For Each a In args
            Dim nm = If(String.IsNullOrEmpty(a.Key), If(pos < p.Params.Count, p.Params(pos).Name, Nothing), a.Key)
            pos += 1
            Dim pp = p.Params.FirstOrDefault(Function(x) String.Equals(x.Name, nm, StringComparison.OrdinalIgnoreCase))
            ' A positional argument beyond the declared parameters gets error 8145, with no
            ' parameter name, here. SQL Server reports error 8144, too many arguments, for it.
            If pp Is Nothing Then Throw New TSqlError(8145, If(nm, "A parameter") & " is not a parameter for procedure " & p.Name & ".")
            c.Vars(pp.Name) = Coerce(a.Value, pp.Type)
            given.Add(pp.Name)
        Next
        For Each pp In p.Params
            c.VarTypes(pp.Name) = pp.Type
            If given.Contains(pp.Name) Then Continue For
            ' An OUTPUT parameter with no default that the caller leaves out becomes NULL here.
            ' SQL Server raises error 201 for it, as it does for any required parameter.
            If pp.DefaultToks Is Nothing AndAlso Not pp.IsOutput Then Throw New TSqlError(201, "Procedure or function '" & p.Name & "' expects parameter '" & pp.Name & "', which was not supplied.")
            c.Vars(pp.Name) = If(pp.DefaultToks Is Nothing, DBNull.Value, Coerce(Eval(pp.DefaultToks, c), pp.Type))
        Next
        ExecBlock(p.Body, c)
        Return c
    End Function

    ' ---- parsing a batch or a procedure body into statements ----

    Private Class Parser
        Public T As List(Of Tok)
        Public P As Integer

        Public Function Peek(Optional ahead As Integer = 0) As Tok
            Return If(P + ahead < T.Count, T(P + ahead), New Tok(TokKind.Raw, ""))
        End Function

        Public Sub SkipSemis()
            Do While P < T.Count AndAlso T(P).IsOp(";") : P += 1 : Loop
        End Sub
    End Class

    Public Function ParseAll(toks As List(Of Tok)) As List(Of Stmt)
        Dim ps As New Parser With {.T = toks}
        Dim r As New List(Of Stmt)
        Do
            ps.SkipSemis()
            If ps.P >= toks.Count Then Exit Do
            r.Add(ParseStmt(ps))
        Loop
        Return r
    End Function

    Private Function ParseStmt(ps As Parser) As Stmt
        ps.SkipSemis()
        Dim t = ps.Peek()
        If t.Isw("BEGIN") AndAlso Not ps.Peek(1).Isw("TRAN", "TRANSACTION", "DISTRIBUTED") Then
            ps.P += 1
            Dim b As New Stmt With {.Kind = "block", .Body = New List(Of Stmt)}
            Do
                ps.SkipSemis()
                If ps.P >= ps.T.Count Then Exit Do
                If ps.Peek().Isw("END") Then
                    ps.P += 1
                    Exit Do
                End If
                b.Body.Add(ParseStmt(ps))
            Loop
            Return b
        End If
        If t.Isw("IF") Then
            ps.P += 1
            Dim s As New Stmt With {.Kind = "if", .Toks = Collect(ps, True)}
            s.ThenS = ParseStmt(ps)
            ps.SkipSemis()
            If ps.Peek().Isw("ELSE") Then
                ps.P += 1
                s.ElseS = ParseStmt(ps)
            End If
            Return s
        End If
        Dim kind = "sql"
        If t.Isw("RETURN") Then
            kind = "return"
        ElseIf t.Isw("SET") Then
            ' SET options other than NOCOUNT, such as XACT_ABORT or ANSI_NULLS, are parsed and
            ' ignored, unlike SQL Server, which applies them.
            kind = If(ps.Peek(1).Kind = TokKind.Var, "set", If(ps.Peek(1).Isw("NOCOUNT"), "nocount", "noop"))
        ElseIf t.Isw("DECLARE") Then
            kind = "declare"
        ElseIf t.Isw("EXEC", "EXECUTE") OrElse (t.IsName AndAlso Procs.ContainsKey(t.Text)) OrElse
               (t.IsName AndAlso ps.Peek(1).IsOp(".") AndAlso Procs.ContainsKey(ps.Peek(2).Text)) Then
            kind = "exec"
        ElseIf t.Isw("BEGIN", "COMMIT", "ROLLBACK", "SAVE", "PRINT", "USE", "GO") Then
            ' Transactions, PRINT and USE do nothing here: no transaction begins, ROLLBACK undoes
            ' nothing, PRINT sends no message and the database is not switched. SQL Server does
            ' all of these.
            kind = "noop"
        End If
        Dim st As New Stmt With {.Kind = kind, .Toks = Collect(ps, False)}
        If kind = "return" OrElse kind = "declare" OrElse kind = "set" Then st.Toks.RemoveAt(0)
        Return st
    End Function

    ''' <summary>Tokens up to the next statement: a ";" or a statement keyword outside parentheses and CASE.</summary>
    Private Function Collect(ps As Parser, condition As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok), depth = 0, cases = 0, seenSet = False, seenValues = False, seenSelect = False
        Dim first = If(condition, "", ps.Peek().Text.ToUpperInvariant())
        Do While ps.P < ps.T.Count
            Dim t = ps.T(ps.P)
            If depth = 0 AndAlso t.IsOp(";") Then
                ps.P += 1
                Exit Do
            End If
            If r.Count > 0 AndAlso depth = 0 AndAlso t.Kind = TokKind.Word Then
                Dim prev = r(r.Count - 1), stops = False
                Select Case t.Text.ToUpperInvariant()
                    Case "SELECT"
                        stops = Not ((first = "INSERT" AndAlso Not seenValues) OrElse (first = "WITH" AndAlso Not seenSelect) OrElse prev.Isw("UNION", "ALL", "EXCEPT", "INTERSECT"))
                        seenSelect = True
                    Case "SET"
                        stops = Not (first = "UPDATE" AndAlso Not seenSet)
                        seenSet = True
                    Case "INSERT", "UPDATE", "DELETE", "BEGIN", "RETURN", "DECLARE", "EXEC", "EXECUTE", "TRUNCATE", "CREATE", "DROP", "ALTER", "PRINT", "WHILE", "COMMIT", "ROLLBACK", "USE"
                        stops = Not (prev.Isw("ON") AndAlso (first = "CREATE" OrElse first = "ALTER"))
                    Case "IF"
                        stops = Not prev.Isw("TABLE", "VIEW", "PROCEDURE", "PROC", "INDEX")
                    Case "ELSE", "END"
                        stops = cases = 0
                End Select
                If stops Then Exit Do
            End If
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            If t.Isw("CASE") Then cases += 1
            If t.Isw("END") AndAlso cases > 0 Then cases -= 1
            If t.Isw("VALUES") Then seenValues = True
            r.Add(t)
            ps.P += 1
        Loop
        Return r
    End Function

    ' ---- running statements ----

    Private Sub ExecBlock(stmts As List(Of Stmt), ctx As ExecContext)
        For Each s In stmts
            If ctx.Returned Then Exit For
            Exec(s, ctx)
        Next
    End Sub

    Private Sub Exec(s As Stmt, ctx As ExecContext)
        Select Case s.Kind
            Case "block"
                ExecBlock(s.Body, ctx)
            Case "if"
                Dim cond As New List(Of Tok) From {New Tok(TokKind.Word, "CASE"), New Tok(TokKind.Word, "WHEN")}
                cond.AddRange(s.Toks)
                cond.AddRange(Tokenize("THEN 1 ELSE 0 END"))
                If Convert.ToInt64(Eval(cond, ctx)) = 1 Then
                    Exec(s.ThenS, ctx)
                ElseIf s.ElseS IsNot Nothing Then
                    Exec(s.ElseS, ctx)
                End If
            Case "return"
                Dim v = If(s.Toks.Count = 0, 0, Eval(s.Toks, ctx))
                ctx.ReturnStatus = If(v Is Nothing OrElse TypeOf v Is DBNull, 0, CInt(Convert.ToInt64(v)))
                ctx.Returned = True
            Case "set"
                Dim nm = s.Toks(0).Text
                If Not ctx.Vars.ContainsKey(nm) Then Throw New TSqlError(137, "Must declare the scalar variable """ & nm & """.")
                ctx.Vars(nm) = Coerce(Eval(s.Toks.Skip(2).ToList(), ctx), TypeOfVar(ctx, nm))
            Case "declare"
                Dim all = s.Toks
                For Each d In SplitCommas(all, 0, all.Count)
                    Dim eq = d.FindIndex(Function(x) x.IsOp("="))
                    Dim typeToks = If(eq < 0, d.Skip(1), d.Skip(1).Take(eq - 1)).Where(Function(x) Not x.Isw("AS"))
                    ctx.VarTypes(d(0).Text) = String.Concat(typeToks.Select(Function(x) x.Text)).ToLowerInvariant()
                    ' Declaring a name already declared in the same part just overwrites it here.
                    ' SQL Server raises error 134 for a repeated declaration.
                    ctx.Vars(d(0).Text) = If(eq < 0, DBNull.Value, Coerce(Eval(d.Skip(eq + 1).ToList(), ctx), ctx.VarTypes(d(0).Text)))
                Next
            Case "nocount"
                ctx.NoCount = s.Toks.Count > 2 AndAlso s.Toks(2).Isw("ON")
                If Not ctx.InProc Then ctx.Session.NoCount = ctx.NoCount
            Case "exec"
                ExecProc(s.Toks, ctx)
            Case "sql"
                ExecSql(s.Toks, ctx)
        End Select
    End Sub

    Private Function TypeOfVar(ctx As ExecContext, nm As String) As String
        Dim t As String = Nothing
        ctx.VarTypes.TryGetValue(nm, t)
        Return t
    End Function

    ''' <summary>EXEC [@r =] name [@p =] value [OUTPUT], ...</summary>
    Private Sub ExecProc(t As List(Of Tok), ctx As ExecContext)
        Dim k = If(t(0).Isw("EXEC", "EXECUTE"), 1, 0)
        Dim retVar As String = Nothing
        If k + 1 < t.Count AndAlso t(k).Kind = TokKind.Var AndAlso t(k + 1).IsOp("=") Then
            retVar = t(k).Text
            k += 2
        End If
        Dim name = t(k).Text
        k += 1
        Do While k + 1 < t.Count AndAlso t(k).IsOp(".")
            name = t(k + 1).Text
            k += 2
        Loop
        Dim p = FindProc(name)
        Dim args As New List(Of KeyValuePair(Of String, Object)), outs As New Dictionary(Of String, String)
        Dim pos = 0
        For Each a In SplitCommas(t, k, t.Count)
            If a.Count = 0 Then Continue For
            Dim pn As String = Nothing
            If a.Count > 2 AndAlso a(0).Kind = TokKind.Var AndAlso a(1).IsOp("=") Then
                pn = a(0).Text
                a = a.Skip(2).ToList()
            End If
            Dim isOut = a.Count > 1 AndAlso a.Last().Isw("OUTPUT", "OUT")
            If isOut Then a.RemoveAt(a.Count - 1)
            If pn Is Nothing AndAlso pos < p.Params.Count Then pn = p.Params(pos).Name
            pos += 1
            If a(0).Isw("DEFAULT") Then Continue For
            If isOut AndAlso a(0).Kind = TokKind.Var AndAlso pn IsNot Nothing Then outs(pn) = a(0).Text
            Dim v = If(a.Count = 1 AndAlso a(0).Kind = TokKind.Word AndAlso Not a(0).Isw("NULL"), a(0).Text, Eval(a, ctx))
            args.Add(New KeyValuePair(Of String, Object)(pn, v))
        Next
        Dim c = CallProc(p, args, ctx)
        For Each kv In outs
            ctx.Vars(kv.Value) = c.Vars(kv.Key)
        Next
        If retVar IsNot Nothing Then ctx.Vars(retVar) = CLng(c.ReturnStatus)
        If ctx.InProc Then Return
        ctx.Resp.WriteReturnStatus(c.ReturnStatus)
        ctx.Resp.WriteDone(DoneProcTok, DoneMore, 0, 0)
    End Sub

    Private Sub ExecSql(t As List(Of Tok), ctx As ExecContext)
        Dim dt = If(ctx.InProc, DoneInProcTok, DoneTok)
        If t.Count > 2 AndAlso t(0).Isw("SELECT") AndAlso t(1).Kind = TokKind.Var AndAlso t(2).IsOp("=") Then
            Dim fromAt = t.FindIndex(Function(x) x.Isw("FROM"))
            If fromAt < 0 Then fromAt = t.Count
            Dim items = SplitCommas(t, 1, fromAt)
            Dim q As New List(Of Tok) From {t(0)}
            For Each it In items
                If q.Count > 1 Then q.Add(New Tok(TokKind.Op, ","))
                q.AddRange(it.Skip(2))
            Next
            q.AddRange(t.Skip(fromAt))
            Dim rs = Query(q, ctx)
            If rs.Rows.Count > 0 Then
                For k = 0 To items.Count - 1
                    ctx.Vars(items(k)(0).Text) = Coerce(rs.Rows.Last()(k), TypeOfVar(ctx, items(k)(0).Text))
                Next
            End If
            ctx.RowCount = rs.Rows.Count
            ctx.Resp.WriteDone(dt, DoneMore Or If(ctx.NoCount, 0, DoneCount), &HC1, rs.Rows.Count)
            Return
        End If
        If t(0).Isw("SELECT", "WITH") Then
            Dim rs = Query(t, ctx)
            ctx.Resp.WriteResultSet(rs)
            ctx.RowCount = rs.Rows.Count
            ctx.Resp.WriteDone(dt, DoneMore Or If(ctx.NoCount, 0, DoneCount), &HC1, rs.Rows.Count)
            Return
        End If
        Using cmd = Command(t, ctx)
            Dim n = cmd.ExecuteNonQuery()
            Dim verb = t(0).Text.ToUpperInvariant()
            Dim curCmd = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, verb)
            If curCmd >= 0 Then
                ctx.RowCount = n
                If verb = "INSERT" AndAlso n > 0 Then
                    Dim into = t.FindIndex(Function(x) x.Isw("INTO"))
                    Dim ti = If(into >= 0 AndAlso into + 1 < t.Count, FindTable(t.Skip(into + 1).TakeWhile(Function(x) x.IsName OrElse x.IsOp(".")).Last().Text), Nothing)
                    If ti IsNot Nothing AndAlso ti.Identity IsNot Nothing Then ctx.Session.LastIdentity = New SqliteCommand("SELECT last_insert_rowid()", Db).ExecuteScalar()
                End If
                ctx.Resp.WriteDone(dt, DoneMore Or If(ctx.NoCount, 0, DoneCount), &HC3 + curCmd, n)
            Else
                ctx.Resp.WriteDone(dt, DoneMore, 0, 0)
            End If
        End Using
    End Sub

    Private Function Command(t As List(Of Tok), ctx As ExecContext) As SqliteCommand
        Dim vt As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim rw = Rewrite(t, vt)
        Dim cmd As New SqliteCommand(Render(rw), Db)
        For Each nm In rw.Where(Function(x) x.Kind = TokKind.Var).Select(Function(x) x.Text).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim v As Object
            If nm = "@__ident" Then
                v = ctx.Session.LastIdentity
            ElseIf nm = "@__rowcount" Then
                v = ctx.RowCount
            ElseIf ctx.Vars.ContainsKey(nm) Then
                v = ctx.Vars(nm)
            Else
                Throw New TSqlError(137, "Must declare the scalar variable """ & nm & """.")
            End If
            Dim ty As String = Nothing
            vt.TryGetValue(nm, ty)
            cmd.Parameters.Add(New SqliteParameter(nm, ToDb(If(ty Is Nothing, v, Coerce(v, ty)))))
        Next
        Return cmd
    End Function

    Private Function Query(t As List(Of Tok), ctx As ExecContext) As ResultSet
        Dim rs As New ResultSet
        Using cmd = Command(t, ctx), r = cmd.ExecuteReader()
            For i = 0 To r.FieldCount - 1
                rs.Names.Add(r.GetName(i))
                Dim decl = If(r.GetDataTypeName(i), "")
                ' Column types are known only for declared types starting with t_ and for INTEGER.
                ' Other columns get an empty type, whereas SQL Server reports a type for each
                ' column.
                rs.Types.Add(If(decl.StartsWith("t_"), decl.Substring(2).Replace("(-1)", "(max)"), If(decl = "INTEGER", "int", "")))
            Next
            Do While r.Read()
                Dim row(r.FieldCount - 1) As Object
                For i = 0 To r.FieldCount - 1
                    row(i) = r.GetValue(i)
                Next
                rs.Rows.Add(row)
            Loop
        End Using
        Return rs
    End Function

    Private Function Eval(expr As List(Of Tok), ctx As ExecContext) As Object
        Dim q As New List(Of Tok) From {New Tok(TokKind.Word, "SELECT")}
        q.AddRange(expr)
        Using cmd = Command(q, ctx)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A value as a variable or column of the given T-SQL type holds it here.</summary>
    Public Function Coerce(v As Object, tsqlType As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse String.IsNullOrEmpty(tsqlType) Then Return If(v, DBNull.Value)
        Dim b = BaseType(tsqlType)
        If IsDateType(b) Then
            Dim d = ParseDate(v)
            Return If(d.HasValue, CObj(FormatDate(d.Value)), v)
        End If
        Select Case b
            Case "bit", "int", "bigint", "smallint", "tinyint"
                Return TdsType.ToLong(v, b)
            Case "decimal", "numeric", "money", "smallmoney", "float", "real"
                ' Decimal, numeric and money values are held as Double floating point here, not as
                ' the exact decimals SQL Server uses.
                Return TdsType.ToDouble(v, b)
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"
                Return TdsType.ToStr(v)
        End Select
        Return v
    End Function

    Public Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Date Then Return FormatDate(CDate(v))
        If TypeOf v Is DateTimeOffset Then Return FormatDate(CType(v, DateTimeOffset).DateTime)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is TimeSpan Then Return v.ToString()
        If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer Then Return CLng(v)
        Return v
    End Function

    ' ---- functions SQL Server has and SQLite lacks ----

    Private Function Part(p As Object) As String
        Select Case CStr(p).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
        End Select
        Throw New TSqlError(155, "'" & CStr(p) & "' is not a recognized datepart option.")
    End Function

    Private Function FloorDiv(a As Long, b As Long) As Long
        Return CLng(Math.Floor(a / b))
    End Function

    Public Function CallFunction(name As String, a As Object()) As Object
        If a.Skip(If(name.StartsWith("DATE") OrElse name.StartsWith("TSQL_CONVERT"), 1, 0)).Any(Function(arg) arg Is Nothing OrElse TypeOf arg Is DBNull) Then Return DBNull.Value
        Select Case name
            Case "LEN"
                Return CLng(TdsType.ToStr(a(0)).TrimEnd(" "c).Length)
            Case "TSQL_LEFT", "TSQL_RIGHT"
                ' A negative length is clamped to 0 here, giving an empty string. SQL Server's
                ' LEFT and RIGHT raise an invalid length error instead.
                Dim s = TdsType.ToStr(a(0)), n = CInt(Math.Min(Math.Max(Convert.ToInt64(a(1)), 0), s.Length))
                Return If(name = "TSQL_LEFT", s.Substring(0, n), s.Substring(s.Length - n))
            Case "TSQL_CONVERT", "TSQL_CONVERT3"
                Return ConvertTo(CStr(a(0)), a(1), If(a.Length > 2 AndAlso Not TypeOf a(2) Is DBNull, CInt(Convert.ToInt64(a(2))), -1))
        End Select
        Dim p = Part(a(0))
        If name = "DATEADD" Then
            Dim d = ParseDate(a(2)).Value, n = CLng(Math.Truncate(Convert.ToDouble(a(1), CultureInfo.InvariantCulture)))
            Select Case p
                Case "year" : d = d.AddYears(CInt(n))
                Case "quarter" : d = d.AddMonths(CInt(n * 3))
                Case "month" : d = d.AddMonths(CInt(n))
                Case "day", "dayofyear", "weekday" : d = d.AddDays(n)
                Case "week" : d = d.AddDays(n * 7)
                Case "hour" : d = d.AddHours(n)
                Case "minute" : d = d.AddMinutes(n)
                Case "second" : d = d.AddSeconds(n)
                Case "millisecond" : d = d.AddMilliseconds(n)
            End Select
            Return FormatDate(d)
        End If
        Dim x = ParseDate(a(1)).Value, y = ParseDate(a(2)).Value
        ' Results are Long here, so a large difference comes back whole. SQL Server's DATEDIFF
        ' returns int and raises an error when the difference does not fit.
        Select Case p
            Case "year" : Return CLng(y.Year - x.Year)
            Case "quarter" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
            Case "month" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
            Case "day", "dayofyear", "weekday" : Return CLng((y.Date - x.Date).TotalDays)
            Case "week" : Return FloorDiv(CLng((y.Date - #12/31/1899#).TotalDays), 7) - FloorDiv(CLng((x.Date - #12/31/1899#).TotalDays), 7)
            Case "hour" : Return FloorDiv(y.Ticks, TimeSpan.TicksPerHour) - FloorDiv(x.Ticks, TimeSpan.TicksPerHour)
            Case "minute" : Return FloorDiv(y.Ticks, TimeSpan.TicksPerMinute) - FloorDiv(x.Ticks, TimeSpan.TicksPerMinute)
            Case "second" : Return FloorDiv(y.Ticks, TimeSpan.TicksPerSecond) - FloorDiv(x.Ticks, TimeSpan.TicksPerSecond)
            Case Else : Return FloorDiv(y.Ticks, TimeSpan.TicksPerMillisecond) - FloorDiv(x.Ticks, TimeSpan.TicksPerMillisecond)
        End Select
    End Function

    ''' <summary>CONVERT(type, value[, style]) and CAST(value AS type).</summary>
    Private Function ConvertTo(tsqlType As String, v As Object, style As Integer) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim b = BaseType(tsqlType)
        If IsCharType(b) Then
            Dim d = If(TypeOf v Is String, ParseDate(v), Nothing)
            Dim s As String
            If d.HasValue AndAlso style >= 0 Then
                Dim styles = {23, 101, 102, 108, 111, 112, 121, 126}
                ' Any style missing from this list, such as 103, gets the first format:
                ' Array.IndexOf gives -1, so Choose picks item 1, "yyyy-MM-dd HH:mm:ss". SQL
                ' Server formats style 103 as dd/mm/yyyy.
                Dim fmt = Choose(Array.IndexOf(styles, style) + 2, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "MM/dd/yyyy", "yyyy.MM.dd", "HH:mm:ss", "yyyy/MM/dd", "yyyyMMdd", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss.fff")
                s = d.Value.ToString(CStr(fmt), CultureInfo.InvariantCulture)
            Else
                s = TdsType.ToStr(v)
            End If
            ' With no length in the type, as in CONVERT(varchar, x), nothing is cut here. SQL
            ' Server gives such a conversion a length of 30.
            Dim m = Regex.Match(tsqlType, "\((\d+)\)")
            If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
            Return s
        End If
        Dim r = Coerce(v, tsqlType)
        If {"decimal", "numeric"}.Contains(b) Then
            Dim m = Regex.Match(tsqlType, ",\s*(\d+)\)")
            r = Math.Round(CDbl(r), If(m.Success, CInt(m.Groups(1).Value), 0), MidpointRounding.AwayFromZero)
        End If
        Return r
    End Function
End Module

Public MustInherit Class TsqlFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        Try
            Return CallFunction(Me.GetType().Name.Substring(2), args)
        Catch
            ' Any error inside a function yields NULL instead of being raised as SQL Server does.
            ' This covers an unknown datepart, which Part reports as error 155, and a failed
            ' conversion.
            Return DBNull.Value
        End Try
    End Function
End Class

<SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class FnLEN : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class FnDATEDIFF : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class FnDATEADD : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="TSQL_LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class FnTSQL_LEFT : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="TSQL_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class FnTSQL_RIGHT : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="TSQL_CONVERT", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class FnTSQL_CONVERT : Inherits TsqlFunction : End Class
<SqliteFunction(Name:="TSQL_CONVERT", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class FnTSQL_CONVERT3 : Inherits TsqlFunction : End Class
