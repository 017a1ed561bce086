' Reads and writes two SQL Server tables keyed by a weixin string: weiXinUser rows, which are
' mapped to ClassWeiXin, and weixinLog rows, which are mapped to ClassWeixinLog. Each operation
' comes as a pair of overloads. The overload that takes a connection string opens its own
' connection, passes it to the overload that takes a SqlConnection, and disposes it afterwards.
' The second overload therefore expects an already open connection that the caller owns. Null
' string arguments are stored as empty strings, and failures are logged as critical through the
' application log rather than thrown, then reported as -1 for writes or Nothing for reads.
Imports System.Data.SqlClient
Imports ClassLibraryGB

Public Class ClassWeiXinManager
    Public Function InsertWeixinLog(weixin As String, server As String, userName As String, pwd As String,
      dbStr As String, ByVal actCode As EnumACKResult, tag As String) As Integer
        ' The connection overload catches its own errors, so this catch only sees failures to
        ' create or open the connection; the Using block still closes the connection when the
        ' inner call returns from inside it.
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return InsertWeixinLog(weixin, server, userName, pwd, sqlCon, actCode, tag)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertWeixinLog")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Inserts one row holding weixin, the act code, tag and server, and returns ExecuteNonQuery's
    ''' affected-row count, so a caller can read 1 as written and -1 as a logged failure.
    ''' </summary>
    Public Function InsertWeixinLog(weixin As String, server As String, userName As String, pwd As String,
      sqlCon As SqlConnection, ByVal actCode As EnumACKResult, tag As String) As Integer
        Try
            ' The enum is converted to a Byte so the parameter goes out as a small integer. A
            ' value outside 0 to 255 fails this checked conversion and ends in the catch.
            Dim ac As Byte = actCode
            Dim sqlStr As String = "INSERT INTO weixinLog (weixin, actCode, tag, server)  VALUES (@weixin,@ac,@tag,@server)"
            Using newCmd As New SqlCommand(sqlStr, sqlCon)
                With newCmd.Parameters
                    .AddWithValue("@weixin", If(weixin, ""))
                    .AddWithValue("@ac", ac)
                    .AddWithValue("@tag", If(tag, ""))
                    .AddWithValue("@server", If(server, ""))
                End With
                Return newCmd.ExecuteNonQuery
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertWeixinLog")
        End Try
        Return -1
    End Function
    Public Function GetWeiXinLogByWeixin(ByVal weiXin As String, ByVal dbStr As String,
   ByVal actCode As EnumACKResult) As ClassWeixinLog
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return GetWeiXinLogByWeixin(weiXin, sqlCon, actCode)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeiXinLogByWeixin")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first matching log row, or Nothing when no row matches or an error occurs. The
    ''' act code filters only for AllTime and Mounth, where the query gains "and actCode=" followed
    ''' by the code's numeric value; every other value matches all act codes for that weixin.
    ''' </summary>
    Public Function GetWeiXinLogByWeixin(ByVal weiXin As String, ByVal sqlconn As SqlConnection,
  ByVal actCode As EnumACKResult) As ClassWeixinLog
        Try
            Dim sqlstr As String = "SELECT * FROM  weiXinlog where weixin=@weixin"
            Dim ac As Byte = actCode
            Select Case actCode
                Case EnumACKResult.AllTime, EnumACKResult.Mounth
                    ' ac is a Byte, so the appended text is only digits.
                    sqlstr = sqlstr & " and actCode=" & ac
                Case Else
            End Select

            Using newCmd As New SqlCommand(sqlstr, sqlconn)
                newCmd.Parameters.AddWithValue("@weixin", If(weiXin, ""))
                Using rCmd As SqlDataReader = newCmd.ExecuteReader
                    ' The body returns on the first row, so at most one record is mapped; with no
                    ' ORDER BY, the server decides which of several matching rows comes first.
                    While rCmd.Read
                        Return GetWeixinLogFromReader(rCmd)
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeiXinLogByWeixin")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the reader's current row into a new ClassWeixinLog by column name and converts
    ''' actCode to the enum. A missing column, or a DBNull that cannot convert to the property type,
    ''' throws; the exception is logged and the method returns Nothing.
    ''' </summary>
    Public Function GetWeixinLogFromReader(ByVal r As SqlDataReader) As ClassWeixinLog
        Try
            Dim wxlog As New ClassWeixinLog
            With wxlog
                .systemTime = r("systemTime")
                .actCode = r("actCode")
                .server = r("server")
                .sn = r("sn")
                .weixin = r("weiXin")
                .tag = r("tag")

            End With
            Return wxlog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeixinLogFromReader")
        End Try
        Return Nothing
    End Function

    Public Function DeleteWeixin(weixin As String, dbStr As String) As Integer
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return DeleteWeixin(weixin, sqlCon)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteWeixin")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Removes every weiXinUser row with this weixin and returns how many were removed: 0 when none
    ''' matched, -1 after a logged error.
    ''' </summary>
    Public Function DeleteWeixin(weixin As String, sqlCon As SqlConnection) As Integer
        Try
            Dim sqlStr As String = "delete from  weiXinUser  where weixin=@weixin"
            Using newCmd As New SqlCommand(sqlStr, sqlCon)
                newCmd.Parameters.AddWithValue("@weixin", If(weixin, ""))
                Return newCmd.ExecuteNonQuery
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteWeixin")
        End Try
        Return -1
    End Function
    Public Function InsertWeixin(weixin As String, server As String, userName As String, pwd As String,
      dbStr As String, centersn As Integer) As Integer
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return InsertWeixin(weixin, server, userName, pwd, sqlCon, centersn)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertWeixin")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Adds one weiXinUser row with pwd stored as given and the centersn number, returning 1 on
    ''' success; whether a duplicate weixin is accepted is left to the table's constraints.
    ''' </summary>
    Public Function InsertWeixin(weixin As String, server As String, userName As String, pwd As String,
       sqlCon As SqlConnection, centersn As Integer) As Integer
        Try
            ' The two pieces are joined with no space before VALUES; the closing parenthesis keeps
            ' the SQL valid, but keep this in mind when editing either piece.
            Dim sqlStr As String = "INSERT INTO weiXinUser (weixin, server, userName, pwd, centersn)" &
                "VALUES (@weixin,@server,@userName,@pwd,@centersn)"
            Using newCmd As New SqlCommand(sqlStr, sqlCon)
                With newCmd.Parameters
                    .AddWithValue("@weixin", If(weixin, ""))
                    .AddWithValue("@server", If(server, ""))
                    .AddWithValue("@userName", If(userName, ""))
                    .AddWithValue("@pwd", If(pwd, ""))
                    .AddWithValue("@centersn", centersn)
                End With
                Return newCmd.ExecuteNonQuery
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertWeixin")
        End Try
        Return -1
    End Function
    Public Function UpdateWeixinByWeiXin(weixin As String, server As String, userName As String, pwd As String,
         dbStr As String, centersn As Integer) As Integer
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return UpdateWeixinByWeiXin(weixin, server, userName, pwd, sqlCon, centersn)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateWeixinByWeiXin")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Overwrites userName, pwd, server and centersn on every row with this weixin and returns the
    ''' number of rows changed, so 0 means no such user exists yet and InsertWeixin is the matching
    ''' call.
    ''' </summary>
    Public Function UpdateWeixinByWeiXin(weixin As String, server As String, userName As String, pwd As String,
         sqlCon As SqlConnection, centersn As Integer) As Integer
        Try
            Dim sqlstr As String = "UPDATE weiXinUser SET  userName =@userName, pwd =@pwd,server=@server, centersn=@centersn where weixin=@weixin"
            Using newCmd As New SqlCommand(sqlstr, sqlCon)
                With newCmd.Parameters
                    .AddWithValue("@userName", If(userName, ""))
                    .AddWithValue("@pwd", If(pwd, ""))
                    .AddWithValue("@server", If(server, ""))
                    .AddWithValue("@centersn", centersn)
                    .AddWithValue("@weixin", If(weixin, ""))
                End With
                Return newCmd.ExecuteNonQuery
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateWeixinByWeiXin")
        End Try
        Return -1
    End Function

    Public Function GetWeiXinByWeixin(ByVal weiXin As String, ByVal dbStr As String, Optional ByVal server As String = "") As ClassWeiXin
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return GetWeiXinByWeixin(weiXin, sqlCon, server)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeiXinByWeixin")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a user row by weixin and returns the first match, mapped by GetWeixinFromReader, or
    ''' Nothing when no row matches or the read fails.
    ''' </summary>
    Public Function GetWeiXinByWeixin(ByVal weiXin As String, ByVal sqlconn As SqlConnection, Optional ByVal server As String = "") As ClassWeiXin

        Try


            Dim sqlstr As String = "SELECT * FROM  weiXinUser where weixin=@weixin"
            Using newCmd As New SqlCommand(sqlstr, sqlconn)
                newCmd.Parameters.AddWithValue("@weixin", If(weiXin, ""))
                Using rCmd As SqlDataReader = newCmd.ExecuteReader
                    While rCmd.Read
                        Return GetWeixinFromReader(rCmd)
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeiXinByWeixin")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps the current row's columns to a ClassWeiXin by name without advancing the reader, so
    ''' callers must have called Read first; a DBNull or missing column is logged and yields
    ''' Nothing.
    ''' </summary>
    Public Function GetWeixinFromReader(ByVal r As SqlDataReader) As ClassWeiXin
        Try
            Dim wx As New ClassWeiXin
            With wx
                .createDate = r("createDate")
                .centersn = r("centersn")
                .pwd = r("pwd")
                .server = r("server")
                .sn = r("sn")
                .userName = r("userName")
                .weiXin = r("weiXin")
            End With
            Return wx
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWeixinFromReader")
        End Try
        Return Nothing
    End Function
End Class


''' <summary>
''' Data holder for one weixinLog row, as filled by GetWeixinLogFromReader.
''' </summary>
Public Class ClassWeixinLog
    Public Property server As String
    Public Property tag As String
    Public Property systemTime As Date
    Public Property actCode As EnumACKResult
    Public Property weixin As String
    Public Property sn As Integer
End Class
''' <summary>
''' Data holder for one weiXinUser row, including the stored pwd, as filled by GetWeixinFromReader.
''' </summary>
Public Class ClassWeiXin
    Public Property centersn As Integer
    Public Property createDate As Date
    Public Property pwd As String
    Public Property userName As String
    Public Property server As String
    Public Property weiXin As String
    Public Property sn As Integer
End Class
