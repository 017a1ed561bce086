' Reads and writes rows of the ZenrirenWeatherAlertUser table as ClassZenrirenWeatherAlertUser
' objects, serving the InterfaceSqlCommon contract. Nearly every operation comes in two overloads:
' one takes a connection string, opens its own SqlConnection inside a Using block and forwards to
' the other, which runs on a connection the caller already opened. Private InterfaceSqlCommon_
' methods map the interface's differently typed members onto the named public ones. Every row read
' goes through GetClassFromReader. Errors are written to My.Application.Log at Critical level and
' swallowed, so callers see -1 for writes and Nothing for reads instead of an exception.
Imports System.Data.SqlClient
Namespace ZenriRen
''' <summary>
''' Keeps no state between calls, so one instance can serve any number of connections.
''' </summary>
Public Class ClassZenrirenWeatherAlertUserManager
    Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser)

#Region "  基础删除  "
    ''' <summary>
    ''' Deletes the row whose sn equals t.sn, using a connection opened and disposed within this
    ''' call.
    ''' </summary>
    Public Function Delete(ByVal dbStr As String, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Delete
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                ' Returning from inside Using still disposes the connection; the outer Catch
                ' mostly sees failures to open it, since the inner overload logs and swallows its
                ' own errors.
                Return Delete(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ delete")
        End Try
        ' Reached only after an exception, so -1 means failure rather than a row count.
        Return -1
    End Function
    ''' <summary>
    ''' Runs on the caller's open connection and leaves it open; a t with the default sn of -1
    ''' matches only a row whose sn is -1.
    ''' </summary>
    Public Function Delete(ByVal sqlConn As SqlConnection, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Delete
        Try
            ' sn is an Integer, so concatenating it always yields a plain number in the SQL text.
            Dim sql As String = "delete FROM  ZenrirenWeatherAlertUser where sn=" & t.sn
            Return SqlExecuteNonQuery(sqlConn, sql)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ delete")
        End Try
        Return -1
    End Function
#End Region

#Region "  基础删除 by sn "
    ''' <summary>
    ''' Despite the interface name, the flag here is the row's sn.
    ''' </summary>
    Public Function DeleteByFlag(ByVal dbStr As String, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).DeleteByFlag
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return DeleteBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ DeleteBySn")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Same delete as Delete(sqlConn, t), keyed by a bare sn instead of an object.
    ''' </summary>
    Public Function DeleteBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As Integer
        Try
            Dim sql As String = "delete FROM  ZenrirenWeatherAlertUser where sn=" & sn
            Return SqlExecuteNonQuery(sqlConn, sql)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ DeleteBySn")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Lets the connection-based interface DeleteByFlag reach DeleteBySn under its public name.
    ''' </summary>
    Private Function InterfaceSqlCommon_DeleteByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).DeleteByFlag
        Return Me.DeleteBySn(sqlConn, sn)
    End Function
#End Region

#Region "  基础读取  "
    ''' <summary>
    ''' In the string-keyed form, GetClassByFlag looks a user up by accountName rather than by sn.
    ''' </summary>
    Public Function GetClassByFlag(ByVal dbStr As String, ByVal account As String) As ClassZenrirenWeatherAlertUser Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetClassByFlag
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByAccount(sqlConn, account)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetClassByAccount")
        End Try
        ' Nothing here means either no matching row or an error that was logged; the caller cannot
        ' tell them apart.
        Return Nothing
    End Function

    ''' <summary>
    ''' Integer-keyed lookup by the table's sn.
    ''' </summary>
    Public Function GetClassBySn(ByVal dbStr As String, ByVal sn As Integer) As ClassZenrirenWeatherAlertUser
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassBySn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Routes the interface's Integer overload of GetClassByFlag to the sn lookup, while the String
    ''' overload goes to the account lookup.
    ''' </summary>
    Private Function InterfaceSqlCommon_GetClassByFlag(ByVal dbStr As String, ByVal sn As Integer) As ClassZenrirenWeatherAlertUser Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetClassByFlag
        Return Me.GetClassBySn(dbStr, sn)
    End Function

    Public Function GetClassBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As ClassZenrirenWeatherAlertUser
        Try
            Dim sql As String = "SELECT *  FROM  ZenrirenWeatherAlertUser  where ZenrirenWeatherAlertUser.sn=" & sn
            Using reader As SqlDataReader = SqlGetReader(sqlConn, sql, "GetClassBySn")
                ' The loop returns on its first row, so only the first match is used and any
                ' further rows are ignored.
                While (reader.Read())
                    Return GetClassFromReader(reader)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassBySn")
        End Try
        Return Nothing
    End Function
    Private Function InterfaceSqlCommon_GetClassByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal sn As Integer) As ClassZenrirenWeatherAlertUser Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetClassByFlag
        Return Me.GetClassBySn(sqlConn, sn)
    End Function

    ''' <summary>
    ''' Unlike the sn lookup, the account goes in as a parameter, so its text is never spliced into
    ''' the SQL.
    ''' </summary>
    Public Function GetClassByAccount(ByVal sqlConn As SqlConnection, ByVal account As String) As ClassZenrirenWeatherAlertUser
        Try
            Dim sql As String = "SELECT  *  FROM  ZenrirenWeatherAlertUser   where ZenrirenWeatherAlertUser.accountName=@accountName"
            Using cmd As SqlCommand = New SqlCommand(sql, sqlConn)
                ' A Nothing account is sent as an empty string, which matches only rows whose
                ' accountName is empty.
                cmd.Parameters.AddWithValue("@accountName", If(account, ""))
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    ' As with the sn lookup, only the first matching row is returned even if
                    ' several share the account.
                    While (reader.Read())
                        Return GetClassFromReader(reader)
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetClassByAccount")
        End Try
        Return Nothing
    End Function
    Private Function InterfaceSqlCommon_GetClassByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal account As String) As ClassZenrirenWeatherAlertUser Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetClassByFlag
        Return Me.GetClassByAccount(sqlConn, account)
    End Function

    ''' <summary>
    ''' Maps one row into a new user object by column name; the reader must already be positioned on
    ''' a row.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassZenrirenWeatherAlertUser
        Try
            Dim t As ClassZenrirenWeatherAlertUser = New ClassZenrirenWeatherAlertUser
            With t
                ' Each assignment converts the column's Object value implicitly; a NULL column
                ' cannot convert to String, so the resulting exception is logged below and Nothing
                ' is returned for that row.
                .accountName = r("accountName")
                .phone = r("phone")
                .sn = r("sn")
                .userName = r("userName")
                ' The stored value is converted straight into EnumZenriRenUserRole with no check
                ' that it names a defined member.
                .userRole = r("userRole")
            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassFromReader")
        End Try
        ' A Nothing result here is why the list builders check each row before adding it.
        Return Nothing
    End Function
#End Region

#Region "  组合读取  "
    ''' <summary>
    ''' Combined filter by role and account, using its own connection.
    ''' </summary>
    Public Function GetListByUserRoleAccount(ByVal dbStr As String, ByVal userRole As EnumZenriRenUserRole, ByVal account As String) As List(Of ClassZenrirenWeatherAlertUser)
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByUserRoleAccount(sqlConn, userRole, account)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetListByUserRoleAccount")
        End Try
        Return Nothing
    End Function

    Public Function GetListByUserRoleAccount(ByVal sqlConn As SqlConnection, ByVal userRole As EnumZenriRenUserRole, ByVal account As String) As List(Of ClassZenrirenWeatherAlertUser)
        Try
            ' CByte turns the role into a numeric literal; a role value outside 0 to 255 would
            ' overflow, be logged and make the method return Nothing.
            Dim sql As String = "SELECT *  FROM  ZenrirenWeatherAlertUser  where ZenrirenWeatherAlertUser.userRole=" & CByte(userRole)
            ' 所有角色 replaces the query with one that has no role filter at all.
            If userRole = EnumZenriRenUserRole.所有角色 Then
                sql = "SELECT *  FROM  ZenrirenWeatherAlertUser "
            End If
            ' Trim maps Nothing to an empty string, so a missing account leaves the account filter
            ' off rather than failing on .Length.
            account = Trim(account)
            If account.Length > 0 Then
                ' Chooses "and" or "where" depending on whether the role filter already added a
                ' WHERE clause.
                If sql.Contains("where") Then
                    sql = sql & " and ZenrirenWeatherAlertUser.accountName =@accountName"
                Else
                    sql = sql & " where ZenrirenWeatherAlertUser.accountName =@accountName"
                End If
            End If
            Using cmd As SqlCommand = New SqlCommand(sql, sqlConn)
                ' The parameter is added only when the SQL names it; adding it otherwise would
                ' leave an unused parameter on the command.
                If account.Length > 0 Then
                    cmd.Parameters.AddWithValue("@accountName", account)
                End If
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    ' The list is created before reading, so no matching rows yields an empty
                    ' list, while Nothing signals an error.
                    Dim r As List(Of ClassZenrirenWeatherAlertUser) = New List(Of ClassZenrirenWeatherAlertUser)
                    While (reader.Read())
                        Dim t As ClassZenrirenWeatherAlertUser = GetClassFromReader(reader)
                        ' Rows that GetClassFromReader could not map are skipped, so the list can
                        ' hold fewer items than the query returned.
                        If t IsNot Nothing Then
                            r.Add(t)
                        End If
                    End While
                    Return r
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetListByUserRoleAccount")
        End Try
        Return Nothing
    End Function
#End Region

#Region "  组合读取 by flag "
    ''' <summary>
    ''' The interface's connection-string GetListByFlag filters on the role's integer value.
    ''' </summary>
    Public Function GetListByFlag(ByVal dbStr As String, ByVal userRole As Integer) As List(Of ClassZenrirenWeatherAlertUser) Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetListByFlag
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByUserRole(sqlConn, userRole)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetListByUserRole")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetListByUserRoleAccount, no value is treated as "all roles"; the integer is compared
    ''' directly with the stored userRole.
    ''' </summary>
    Public Function GetListByUserRole(ByVal sqlConn As SqlConnection, ByVal userRole As Integer) As List(Of ClassZenrirenWeatherAlertUser)
        Try
            ' userRole is an Integer, so the concatenated SQL carries only a number.
            Dim sql As String = "SELECT  *  FROM  ZenrirenWeatherAlertUser  where ZenrirenWeatherAlertUser.userRole=" & userRole
            Using reader As SqlDataReader = SqlGetReader(sqlConn, sql, "GetListByUserRole")
                Dim r As List(Of ClassZenrirenWeatherAlertUser) = New List(Of ClassZenrirenWeatherAlertUser)
                While (reader.Read())
                    Dim t As ClassZenrirenWeatherAlertUser = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        r.Add(t)
                    End If
                End While
                Return r
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ GetListByUserRole")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sends the connection-based interface GetListByFlag to the role filter.
    ''' </summary>
    Private Function InterfaceSqlCommon_GetListByFlag(ByVal sqlConn As SqlConnection, ByVal userRole As Integer) As List(Of ClassZenrirenWeatherAlertUser) Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetListByFlag
        Return Me.GetListByUserRole(sqlConn, userRole)
    End Function
#End Region

#Region "  组合读取 by flag "
    Public Function GetListByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As List(Of ClassZenrirenWeatherAlertUser)
        Return Nothing
    End Function

    Private Function InterfaceSqlCommon_GetListByFlag(ByVal dbStr As String, ByVal flag As String) As List(Of ClassZenrirenWeatherAlertUser) Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetListByFlag
        Return Me.GetListByFlagNotUse(dbStr, flag)
    End Function

    Public Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As List(Of ClassZenrirenWeatherAlertUser)
        Return Nothing
    End Function

    Private Function InterfaceSqlCommon_GetListByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As String) As System.Collections.Generic.List(Of ClassZenrirenWeatherAlertUser) Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).GetListByFlag
        Return Me.GetListByFlagNotUse(sqlConn, flag)
    End Function
#End Region

#Region "  插入  "
    ''' <summary>
    ''' Inserts one user over a fresh connection; the return value is the affected-row count, or -1
    ''' after a logged error.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Insert
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ Insert")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' t.sn is neither read nor updated, so the caller's object keeps sn = -1 after inserting;
    ''' reading the row back is the way to learn its sn.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Insert
        Try
            ' The role is written as a CByte literal, while the text fields go through parameters.
            Dim sql As String = "INSERT INTO ZenrirenWeatherAlertUser  (accountName, userRole, userName, phone)  " & _
                                "VALUES     (@accountName" & _
                                "," & CByte(t.userRole) & _
                                ", @userName" & _
                                ", @phone" & _
                                ")"
            Using cmd As SqlCommand = New SqlCommand(sql, sqlConn)
                ' accountName is replaced by an empty string if Nothing but is not trimmed here,
                ' unlike in Update.
                cmd.Parameters.AddWithValue("@accountName", If(t.accountName, ""))
                ' Trim also turns Nothing into an empty string, so userName and phone are never
                ' sent as NULL.
                cmd.Parameters.AddWithValue("@userName", Trim(t.userName))
                cmd.Parameters.AddWithValue("@phone", Trim(t.phone))
                ' ExecuteNonQuery returns the number of rows inserted, normally 1.
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ Insert")
        End Try
        Return -1
    End Function
#End Region

#Region "  更新  "
    ''' <summary>
    ''' Updates one user over a fresh connection, returning the affected-row count or -1 after a
    ''' logged error.
    ''' </summary>
    Public Function Update(ByVal dbStr As String, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Update
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ Update")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Overwrites accountName, userRole, userName and phone on the row whose sn equals t.sn; sn
    ''' itself is never changed.
    ''' </summary>
    Public Function Update(ByVal sqlConn As SqlConnection, ByVal t As ClassZenrirenWeatherAlertUser) As Integer Implements InterfaceSqlCommon(Of ClassZenrirenWeatherAlertUser).Update
        Try
            ' As in Insert, the role is embedded via CByte and the text fields are parameters; the
            ' WHERE uses t.sn directly.
            Dim sql As String = "UPDATE    ZenrirenWeatherAlertUser " & _
                                "SET accountName =@accountName" & _
                                ", userRole =" & CByte(t.userRole) & _
                                " , userName =@userName" & _
                                " , phone =@phone" & _
                                " where sn=" & t.sn
            Using cmd As SqlCommand = New SqlCommand(sql, sqlConn)
                ' accountName is trimmed here, so an account inserted with padding loses it on its
                ' first update.
                cmd.Parameters.AddWithValue("@accountName", Trim(t.accountName))
                cmd.Parameters.AddWithValue("@userName", Trim(t.userName))
                cmd.Parameters.AddWithValue("@phone", Trim(t.phone))
                ' A return of 0 means no row had that sn, for example when t was never loaded from
                ' the table.
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenWeatherAlertUserManager_ Update")
        End Try
        ' Only an exception leads here, so -1 stays distinct from the 0 returned when no row
        ' matched.
        Return -1
    End Function
#End Region

End Class
End Namespace
