' Stand-in for SQL Server, used for running and testing the project here (not shipped).
' This file turns T-SQL into SQLite: tokenizer, rewriting, CREATE TABLE, the schema's column types, dates.

Public Enum TokKind
    Word
    Ident
    Str
    Num
    Var
    Op
    Raw
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String

    Public Sub New(k As TokKind, t As String)
        Kind = k
        Text = t
    End Sub

    Public Function Isw(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TokKind.Word OrElse Kind = TokKind.Ident
        End Get
    End Property

    Public Function Render() As String
        Select Case Kind
            Case TokKind.Ident : Return """" & Text.Replace("""", """""") & """"
            Case TokKind.Str : Return "'" & Text.Replace("'", "''") & "'"
            Case TokKind.Word : Return If(Text.Contains("#"), """" & Text & """", Text)
            Case Else : Return Text
        End Select
    End Function
End Class

Public Class TableInfo
    Public Name As String
    Public Columns As New List(Of String)
    Public Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Identity As String
End Class

Public Module SqlRewriter
    Public Tables As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly DateFormats As String() = {
        "yyyy-M-d H:m:s.FFFFFFF", "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d", "yyyy-M-dTH:m:s.FFFFFFF", "yyyy-M-dTH:m:s",
        "yyyy/M/d H:m:s.FFFFFFF", "yyyy/M/d H:m:s", "yyyy/M/d H:m", "yyyy/M/d", "yyyy.M.d H:m:s", "yyyy.M.d",
        "yyyy-M-d h:m:s tt", "yyyy/M/d h:m:s tt", "yyyy/M/d tt h:m:s", "yyyyMMdd", "yyyyMMdd H:m:s",
        "M/d/yyyy H:m:s.FFFFFFF", "M/d/yyyy H:m:s", "M/d/yyyy h:m:s tt", "M/d/yyyy H:m", "M/d/yyyy h:m tt", "M/d/yyyy",
        "MMM d yyyy h:mmtt", "MMM d yyyy H:m:s"}

    Public Function ParseDate(v As Object) As Date?
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        If Not TypeOf v Is String Then Return Nothing
        Dim d As Date
        If Date.TryParseExact(CStr(v).Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Return Nothing
    End Function

    Public Function FormatDate(d As Date) As String
        ' Only milliseconds are kept, so a datetime2 literal with finer fractions loses digits
        ' here, unlike SQL Server, which keeps up to seven.
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function BaseType(tsqlType As String) As String
        If tsqlType Is Nothing Then Return ""
        Dim p = tsqlType.IndexOf("("c)
        Return If(p < 0, tsqlType, tsqlType.Substring(0, p)).Trim().ToLowerInvariant()
    End Function

    Public Function IsDateType(tsqlType As String) As Boolean
        Return {"datetime", "smalldatetime", "date", "datetime2", "datetimeoffset"}.Contains(BaseType(tsqlType))
    End Function

    Public Function IsCharType(tsqlType As String) As Boolean
        Return {"char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "xml"}.Contains(BaseType(tsqlType))
    End Function

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length
        Do While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                Do While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : Loop
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok(TokKind.Str, ReadQuoted(sql, i, "'"c)))
            ElseIf c = "["c Then
                r.Add(New Tok(TokKind.Ident, ReadQuoted(sql, i, "]"c)))
            ElseIf c = """"c Then
                r.Add(New Tok(TokKind.Ident, ReadQuoted(sql, i, """"c)))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim s = i + 2
                i = s
                Do While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : Loop
                r.Add(New Tok(TokKind.Raw, "X'" & sql.Substring(s, i - s) & "'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                Do While i < n
                    Dim d = sql(i)
                    If Char.IsDigit(d) OrElse d = "."c Then
                        i += 1
                    ElseIf (d = "e"c OrElse d = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                        i += 2
                    Else
                        Exit Do
                    End If
                Loop
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf c = "@"c OrElse IsWordChar(c) Then
                Dim s = i
                i += 1
                If c = "@"c AndAlso i < n AndAlso sql(i) = "@"c Then i += 1
                Do While i < n AndAlso IsWordChar(sql(i)) : i += 1 : Loop
                r.Add(New Tok(If(c = "@"c, TokKind.Var, TokKind.Word), sql.Substring(s, i - s)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If {"<=", ">=", "<>", "!=", "!<", "!>", "||"}.Contains(two) Then
                    r.Add(New Tok(TokKind.Op, two))
                    i += 2
                Else
                    r.Add(New Tok(TokKind.Op, c.ToString()))
                    i += 1
                End If
            End If
        Loop
        Return r
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Private Function ReadQuoted(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        Do While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close)
                    i += 2
                    Continue Do
                End If
                i += 1
                Exit Do
            End If
            sb.Append(sql(i))
            i += 1
        Loop
        Return sb.ToString()
    End Function

    Public Function Render(toks As IEnumerable(Of Tok)) As String
        Return String.Join(" ", toks.Select(Function(t) t.Render()))
    End Function

    ''' <summary>Index of the ")" that closes the "(" at index open.</summary>
    Public Function CloseOf(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For k = open To t.Count - 1
            If t(k).IsOp("(") Then depth += 1
            If t(k).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return k
            End If
        Next
        Return t.Count - 1
    End Function

    ''' <summary>Splits t(from..upto-1) at the commas outside parentheses.</summary>
    Public Function SplitCommas(t As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For k = from To upto - 1
            If t(k).IsOp("(") Then depth += 1
            If t(k).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(k).IsOp(",") Then
                parts.Add(cur)
                cur = New List(Of Tok)
            Else
                cur.Add(t(k))
            End If
        Next
        If cur.Count > 0 OrElse parts.Count > 0 Then parts.Add(cur)
        Return parts
    End Function

    Public Function FindTable(name As String) As TableInfo
        Dim ti As TableInfo = Nothing
        Tables.TryGetValue(name, ti)
        Return ti
    End Function

    Private Function IsDbo(t As Tok) As Boolean
        Return t.IsName AndAlso String.Equals(t.Text, "dbo", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>T-SQL statement tokens to SQLite statement tokens. varTypes gets the column type each @variable is compared with or stored into.</summary>
    Public Function Rewrite(src As List(Of Tok), varTypes As Dictionary(Of String, String)) As List(Of Tok)
        If src.Count > 1 AndAlso src(0).Isw("CREATE") AndAlso src(1).Isw("TABLE") Then Return New List(Of Tok) From {New Tok(TokKind.Raw, CreateTable(src))}
        Dim t As New List(Of Tok)(src)
        NestJoins(t)
        Dim ddl = t.Count > 0 AndAlso t(0).Isw("CREATE", "ALTER", "DROP")
        Dim o As New List(Of Tok), limits As New Dictionary(Of Integer, String), depth = 0, inSet = False
        Dim first = If(t.Count > 0, t(0).Text.ToUpperInvariant(), "")
        Dim i = 0
        Do While i < t.Count
            Dim c = t(i)
            Dim nx = If(i + 1 < t.Count, t(i + 1), New Tok(TokKind.Raw, ""))
            Dim isCall = nx.IsOp("(")
            Dim emptyCall = isCall AndAlso i + 2 < t.Count AndAlso t(i + 2).IsOp(")")
            If IsDbo(c) AndAlso nx.IsOp(".") Then
                If o.Count >= 2 AndAlso o(o.Count - 1).IsOp(".") AndAlso o(o.Count - 2).IsName Then o.RemoveRange(o.Count - 2, 2)
                i += 2
                Continue Do
            ElseIf c.IsName AndAlso nx.IsOp(".") AndAlso i + 2 < t.Count AndAlso t(i + 2).IsOp(".") Then
                i += 3
                Continue Do
            ElseIf c.Isw("TOP") AndAlso o.Count > 0 AndAlso o(o.Count - 1).Isw("SELECT", "DISTINCT", "ALL") Then
                If isCall Then
                    Dim e = CloseOf(t, i + 1)
                    limits(depth) = Render(t.GetRange(i + 2, e - i - 2))
                    i = e + 1
                Else
                    limits(depth) = nx.Text
                    i += 2
                End If
                ' TOP ... PERCENT drops the limit altogether, so the query returns every row,
                ' unlike SQL Server, which returns only that share of the rows.
                If i < t.Count AndAlso t(i).Isw("PERCENT") Then
                    limits.Remove(depth)
                    i += 1
                End If
                Continue Do
            ElseIf c.IsOp("(") Then
                depth += 1
            ElseIf c.IsOp(")") Then
                If limits.ContainsKey(depth) Then
                    o.Add(New Tok(TokKind.Raw, "LIMIT " & limits(depth)))
                    limits.Remove(depth)
                End If
                depth -= 1
            ElseIf c.Isw("GETDATE", "SYSDATETIME", "GETUTCDATE", "SYSUTCDATETIME") AndAlso emptyCall OrElse c.Isw("CURRENT_TIMESTAMP") Then
                Dim utc = c.Text.ToUpperInvariant().Contains("UTC")
                ' Each of these becomes text with millisecond precision from strftime's %f,
                ' whereas SQL Server's SYSDATETIME and SYSUTCDATETIME give datetime2 values with
                ' seven fractional digits.
                o.Add(New Tok(TokKind.Raw, "strftime('%Y-%m-%d %H:%M:%f','now'" & If(utc, "", ",'localtime'") & ")"))
                i += If(c.Isw("CURRENT_TIMESTAMP"), 1, 3)
                Continue Do
            ElseIf (c.Isw("SCOPE_IDENTITY") AndAlso emptyCall) OrElse (c.Kind = TokKind.Var AndAlso c.Text.ToUpperInvariant() = "@@IDENTITY") Then
                ' SCOPE_IDENTITY() and @@IDENTITY become the same variable here, whereas SQL
                ' Server's @@IDENTITY also reflects identity values inserted by triggers in other
                ' scopes.
                o.Add(New Tok(TokKind.Var, "@__ident"))
                i += If(c.Kind = TokKind.Var, 1, 3)
                Continue Do
            ElseIf c.Kind = TokKind.Var AndAlso c.Text.ToUpperInvariant() = "@@ROWCOUNT" Then
                c = New Tok(TokKind.Var, "@__rowcount")
            ElseIf c.Kind = TokKind.Var AndAlso c.Text.StartsWith("@@") Then
                ' Any other @@ variable, such as @@ERROR or @@TRANCOUNT, reads as the number 0,
                ' whatever SQL Server would report.
                c = New Tok(TokKind.Num, "0")
            ElseIf c.IsOp("+") AndAlso ((o.Count > 0 AndAlso o(o.Count - 1).Kind = TokKind.Str) OrElse nx.Kind = TokKind.Str) Then
                ' "+" becomes "||" only when the token before or after it is a string literal, so
                ' two text columns or variables joined by "+" stay an addition. SQLite evaluates
                ' that numerically, while SQL Server concatenates them. For example, 'a' + Name +
                ' Code gives 'a' || Name + Code.
                c = New Tok(TokKind.Op, "||")
            ElseIf c.Isw("ISNULL") AndAlso isCall Then
                c = New Tok(TokKind.Word, "IFNULL")
            ElseIf c.Isw("LEFT", "RIGHT") AndAlso isCall Then
                c = New Tok(TokKind.Word, "TSQL_" & c.Text.ToUpperInvariant())
            ElseIf c.Isw("DATEDIFF", "DATEADD", "DATEPART", "DATENAME") AndAlso isCall AndAlso i + 2 < t.Count AndAlso t(i + 2).IsName Then
                o.Add(c)
                o.Add(nx)
                o.Add(New Tok(TokKind.Str, t(i + 2).Text.ToLowerInvariant()))
                depth += 1
                i += 3
                Continue Do
            ElseIf c.Isw("CONVERT", "CAST", "TRY_CONVERT", "TRY_CAST") AndAlso isCall Then
                Dim e = CloseOf(t, i + 1)
                Dim parts = SplitCommas(t, i + 2, e)
                Dim typ As List(Of Tok), args As New List(Of Tok)
                If c.Isw("CAST", "TRY_CAST") Then
                    Dim inner = t.GetRange(i + 2, e - i - 2)
                    Dim asAt = inner.FindLastIndex(Function(x) x.Isw("AS"))
                    typ = inner.GetRange(asAt + 1, inner.Count - asAt - 1)
                    args.AddRange(inner.GetRange(0, asAt))
                Else
                    typ = parts(0)
                    For p = 1 To parts.Count - 1
                        If p > 1 Then args.Add(New Tok(TokKind.Op, ","))
                        args.AddRange(parts(p))
                    Next
                End If
                Dim repl As New List(Of Tok) From {New Tok(TokKind.Word, "TSQL_CONVERT"), New Tok(TokKind.Op, "("),
                    New Tok(TokKind.Str, String.Concat(typ.Select(Function(x) x.Text)).ToLowerInvariant()), New Tok(TokKind.Op, ",")}
                repl.AddRange(args)
                repl.Add(New Tok(TokKind.Op, ")"))
                t.RemoveRange(i, e - i + 1)
                t.InsertRange(i, repl)
                Continue Do
            ElseIf c.Isw("WITH") AndAlso isCall AndAlso i + 2 < t.Count AndAlso t(i + 2).Isw("NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "READUNCOMMITTED", "TABLOCK", "TABLOCKX", "NOWAIT", "PAGLOCK") Then
                i = CloseOf(t, i + 1) + 1
                Continue Do
            ElseIf c.IsOp("(") AndAlso nx.Isw("NOLOCK") AndAlso i + 2 < t.Count AndAlso t(i + 2).IsOp(")") Then
                i += 3
                Continue Do
            ElseIf c.Isw("TRUNCATE") AndAlso nx.Isw("TABLE") Then
                ' TRUNCATE TABLE becomes DELETE FROM. With AUTOINCREMENT, that keeps the counter
                ' in sqlite_sequence, so identity values continue instead of restarting at the
                ' seed as they do after SQL Server's TRUNCATE.
                o.Add(New Tok(TokKind.Word, "DELETE"))
                c = New Tok(TokKind.Word, "FROM")
                i += 1
            ElseIf ddl AndAlso c.Isw("CLUSTERED", "NONCLUSTERED") Then
                i += 1
                Continue Do
            ElseIf ddl AndAlso c.Isw("ON") AndAlso nx.IsName AndAlso nx.Text.ToUpperInvariant() = "PRIMARY" Then
                i += 2
                Continue Do
            ElseIf ddl AndAlso c.Isw("WITH", "INCLUDE") AndAlso isCall Then
                i = CloseOf(t, i + 1) + 1
                Continue Do
            ElseIf first = "UPDATE" AndAlso depth = 0 AndAlso c.Isw("SET", "WHERE", "FROM") Then
                inSet = c.Isw("SET")
            ElseIf inSet AndAlso depth = 0 AndAlso c.IsName AndAlso nx.IsOp(".") AndAlso i + 3 < t.Count AndAlso t(i + 2).IsName AndAlso t(i + 3).IsOp("=") Then
                i += 2
                Continue Do
            ElseIf c.Isw("VALUES") AndAlso o.Count >= 2 AndAlso o(o.Count - 2).Isw("INTO", "INSERT") AndAlso isCall Then
                Dim ti = FindTable(o(o.Count - 1).Text)
                If ti IsNot Nothing AndAlso ti.Identity IsNot Nothing AndAlso SplitCommas(t, i + 2, CloseOf(t, i + 1)).Count = ti.Columns.Count - 1 Then
                    o.Add(New Tok(TokKind.Raw, "(" & String.Join(", ", ti.Columns.Where(Function(x) x <> ti.Identity).Select(Function(x) New Tok(TokKind.Ident, x).Render())) & ")"))
                End If
            End If
            o.Add(c)
            i += 1
        Loop
        If limits.ContainsKey(0) Then o.Add(New Tok(TokKind.Raw, "LIMIT " & limits(0)))
        If first = "UPDATE" Then o = UpdateFrom(o)
        ApplyColumnTypes(o, varTypes)
        Return o
    End Function

    ''' <summary>A JOIN B JOIN C ON c1 ON c2 (a join whose ON follows another join's) becomes A JOIN (B JOIN C ON c1) ON c2, which SQLite reads.</summary>
    Private Sub NestJoins(t As List(Of Tok))
        Dim i = 0
        Do While i < t.Count - 2
            Dim tableEnd = i + 2
            If tableEnd < t.Count AndAlso t(tableEnd).IsName AndAlso Not t(tableEnd).Isw("ON", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "WHERE", "AS") Then tableEnd += 1
            If t(i).Isw("JOIN") AndAlso t(i + 1).IsName AndAlso tableEnd < t.Count AndAlso t(tableEnd).Isw("INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN") Then
                Dim pending = 1, depth = 0
                For k = tableEnd To t.Count - 1
                    If t(k).IsOp("(") Then
                        depth += 1
                    ElseIf t(k).IsOp(")") Then
                        depth -= 1
                    ElseIf depth = 0 AndAlso t(k).Isw("JOIN") Then
                        pending += 1
                    ElseIf depth = 0 AndAlso t(k).Isw("ON") Then
                        If pending = 1 Then
                            t.Insert(k, New Tok(TokKind.Op, ")"))
                            t.Insert(i + 1, New Tok(TokKind.Op, "("))
                            Exit For
                        End If
                        pending -= 1
                    End If
                Next
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>UPDATE t SET ... FROM joins WHERE ... becomes UPDATE t SET ... WHERE rowid IN (SELECT t.rowid FROM joins WHERE ...).</summary>
    Private Function UpdateFrom(o As List(Of Tok)) As List(Of Tok)
        Dim depth = 0, fromAt = -1, whereAt = o.Count
        For k = 0 To o.Count - 1
            If o(k).IsOp("(") Then depth += 1
            If o(k).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso o(k).Isw("FROM") AndAlso fromAt < 0 Then fromAt = k
            If depth = 0 AndAlso o(k).Isw("WHERE") AndAlso fromAt >= 0 Then whereAt = k
        Next
        If fromAt < 0 OrElse o.Count < 2 Then Return o
        Dim target = o(1).Text, table = target
        For k = fromAt + 1 To whereAt - 1
            If String.Equals(o(k).Text, target, StringComparison.OrdinalIgnoreCase) AndAlso o(k).IsName AndAlso o(k - 1).IsName AndAlso Not o(k - 1).Isw("FROM", "JOIN", "AND", "OR", "ON", "NOT") AndAlso Not (k + 1 < o.Count AndAlso o(k + 1).IsOp(".")) Then
                table = If(o(k - 1).Isw("AS"), o(k - 2).Text, o(k - 1).Text)
            End If
        Next
        Dim r = o.Take(fromAt).ToList()
        r(1) = New Tok(TokKind.Ident, table)
        r.AddRange(Tokenize("WHERE rowid IN (SELECT"))
        r.Add(New Tok(TokKind.Ident, target))
        r.AddRange(Tokenize(". rowid"))
        r.AddRange(o.Skip(fromAt).Take(whereAt - fromAt))
        r.AddRange(o.Skip(whereAt))
        r.Add(New Tok(TokKind.Op, ")"))
        Return r
    End Function

    ''' <summary>Literals and @variables compared with, or stored into, a datetime or bit column take that column's form.</summary>
    Private Sub ApplyColumnTypes(o As List(Of Tok), varTypes As Dictionary(Of String, String))
        Dim used As New List(Of String)
        For k = 0 To o.Count - 2
            If o(k).Isw("FROM", "JOIN", "INTO", "UPDATE") AndAlso o(k + 1).IsName Then used.Add(o(k + 1).Text)
        Next
        Dim target As New Dictionary(Of Integer, String)
        If o.Count > 3 AndAlso o(0).Isw("INSERT") Then
            Dim v = o.FindIndex(Function(x) x.Isw("VALUES"))
            Dim lp = o.FindIndex(Function(x) x.IsOp("("))
            If v > 0 AndAlso lp > 0 AndAlso lp < v Then
                Dim cols = SplitCommas(o, lp + 1, CloseOf(o, lp)).Select(Function(p) p.Last().Text).ToList()
                Dim k = v + 1
                Do While k < o.Count AndAlso o(k).IsOp("(")
                    Dim e = CloseOf(o, k), pos = 0, start = k + 1
                    For Each p In SplitCommas(o, k + 1, e)
                        If p.Count = 1 AndAlso pos < cols.Count Then target(start) = cols(pos)
                        start += p.Count + 1
                        pos += 1
                    Next
                    k = e + 1
                    If k < o.Count AndAlso o(k).IsOp(",") Then k += 1
                Loop
            End If
        End If
        For k = 0 To o.Count - 1
            If o(k).Kind <> TokKind.Str AndAlso o(k).Kind <> TokKind.Var Then Continue For
            Dim col As String = Nothing
            If Not target.TryGetValue(k, col) Then col = ComparedColumn(o, k)
            If col Is Nothing Then Continue For
            Dim ty = ColumnType(used, col)
            If ty Is Nothing Then Continue For
            If o(k).Kind = TokKind.Var Then
                varTypes(o(k).Text) = ty
            ElseIf IsDateType(ty) Then
                Dim d = ParseDate(o(k).Text)
                If d.HasValue Then o(k) = New Tok(TokKind.Str, FormatDate(d.Value))
            ElseIf BaseType(ty) = "bit" AndAlso {"true", "false"}.Contains(o(k).Text.ToLowerInvariant()) Then
                o(k) = New Tok(TokKind.Num, If(o(k).Text.ToLowerInvariant() = "true", "1", "0"))
            End If
        Next
    End Sub

    Private Function ComparedColumn(o As List(Of Tok), k As Integer) As String
        Dim cmp = Function(x As Tok) x.Kind = TokKind.Op AndAlso {"=", "<", ">", "<=", ">=", "<>", "!=", "!<", "!>"}.Contains(x.Text)
        If k >= 2 AndAlso (cmp(o(k - 1)) OrElse o(k - 1).Isw("BETWEEN", "LIKE")) AndAlso o(k - 2).IsName Then Return o(k - 2).Text
        If k >= 4 AndAlso o(k - 1).Isw("AND") AndAlso o(k - 3).Isw("BETWEEN") AndAlso o(k - 4).IsName Then Return o(k - 4).Text
        If k + 2 < o.Count AndAlso cmp(o(k + 1)) AndAlso o(k + 2).IsName Then
            Dim j = k + 2
            Do While j + 2 < o.Count AndAlso o(j + 1).IsOp(".") AndAlso o(j + 2).IsName : j += 2 : Loop
            Return o(j).Text
        End If
        Return Nothing
    End Function

    Private Function ColumnType(used As List(Of String), col As String) As String
        For Each tn In used.Concat(Tables.Keys)
            Dim ti = FindTable(tn)
            If ti IsNot Nothing AndAlso ti.Types.ContainsKey(col) Then Return ti.Types(col)
        Next
        Return Nothing
    End Function

    ''' <summary>CREATE TABLE in T-SQL to SQLite. Each column is declared as t_&lt;T-SQL type&gt;, which keeps SQLite's affinity and tells the result its type.</summary>
    Private Function CreateTable(t As List(Of Tok)) As String
        Dim k = 2
        Dim ti As New TableInfo
        Do While k < t.Count AndAlso Not t(k).IsOp("(")
            If t(k).IsName Then ti.Name = t(k).Text
            k += 1
        Loop
        Dim defs As New List(Of String), constraints As New List(Of List(Of Tok))
        For Each d In SplitCommas(t, k + 1, CloseOf(t, k))
            If d.Count = 0 Then Continue For
            If d(0).Isw("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                constraints.Add(d)
                Continue For
            End If
            Dim name = d(0).Text, j = 2
            Dim typ = If(d.Count > 1, d(1).Text.ToLowerInvariant(), "sql_variant"), args = ""
            If j < d.Count AndAlso d(j).IsOp("(") Then
                Dim e = CloseOf(d, j)
                args = "(" & String.Join(",", d.GetRange(j + 1, e - j - 1).Where(Function(x) Not x.IsOp(",")).Select(Function(x) x.Text.ToLowerInvariant())) & ")"
                j = e + 1
            End If
            ti.Columns.Add(name)
            ti.Types(name) = typ & args
            Dim rest = d.GetRange(j, d.Count - j)
            Dim df = rest.FindIndex(Function(x) x.Isw("DEFAULT"))
            If df >= 0 AndAlso df + 1 < rest.Count AndAlso rest(df + 1).Kind = TokKind.Word AndAlso Not rest(df + 1).Isw("NULL") Then
                rest.Insert(If(df + 2 < rest.Count AndAlso rest(df + 2).IsOp("("), CloseOf(rest, df + 2) + 1, df + 2), New Tok(TokKind.Op, ")"))
                rest.Insert(df + 1, New Tok(TokKind.Op, "("))
            End If
            If rest.Any(Function(x) x.Isw("IDENTITY")) Then
                ti.Identity = name
                ' The seed and increment of IDENTITY(seed, increment) are ignored, so values
                ' follow SQLite's AUTOINCREMENT rather than the declared seed and step. The column
                ' also becomes the table's primary key even where the SQL Server definition gave
                ' it none.
                defs.Add(New Tok(TokKind.Ident, name).Render() & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            Dim kept As New List(Of Tok)
            For r = 0 To rest.Count - 1
                ' Explicit COLLATE clauses are dropped, and char-type columns all get NOCASE below
                ' instead. In SQLite, NOCASE folds only ASCII letters, so SQL Server's case- or
                ' accent-sensitive collations are not reproduced.
                If rest(r).Isw("COLLATE") Then
                    r += 1
                ElseIf rest(r).Isw("NOT") AndAlso r + 1 < rest.Count AndAlso rest(r + 1).Isw("FOR") Then
                    r += 2
                ElseIf Not rest(r).Isw("ROWGUIDCOL", "SPARSE", "CLUSTERED", "NONCLUSTERED") Then
                    Dim x = rest(r)
                    If typ = "bit" AndAlso x.Kind = TokKind.Str AndAlso {"true", "false"}.Contains(x.Text.ToLowerInvariant()) Then x = New Tok(TokKind.Num, If(x.Text.ToLowerInvariant() = "true", "1", "0"))
                    kept.Add(x)
                End If
            Next
            defs.Add(New Tok(TokKind.Ident, name).Render() & " t_" & typ & args.Replace("max", "-1") & If(IsCharType(typ), " COLLATE NOCASE ", " ") & Render(Rewrite(kept, New Dictionary(Of String, String))))
        Next
        For Each d In constraints
            Dim c = Rewrite(d.Where(Function(x) Not x.Isw("ASC", "DESC")).ToList(), New Dictionary(Of String, String))
            Dim pk = c.FindIndex(Function(x) x.Isw("PRIMARY"))
            If pk >= 0 AndAlso ti.Identity IsNot Nothing Then
                Dim lp = c.FindIndex(Function(x) x.IsOp("("))
                Dim keyCols = SplitCommas(c, lp + 1, CloseOf(c, lp))
                If keyCols.Count = 1 AndAlso String.Equals(keyCols(0)(0).Text, ti.Identity, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' A primary key on columns other than the identity becomes UNIQUE, since SQLite
                ' allows one primary key per table. Unlike SQL Server's primary key, a SQLite
                ' UNIQUE constraint accepts NULLs, even repeated ones.
                c(pk) = New Tok(TokKind.Word, "UNIQUE")
                c.RemoveAt(pk + 1)
            End If
            defs.Add(Render(c))
        Next
        Tables(ti.Name) = ti
        Return "CREATE TABLE " & New Tok(TokKind.Ident, ti.Name).Render() & " (" & String.Join(", ", defs) & ")"
    End Function
End Module
