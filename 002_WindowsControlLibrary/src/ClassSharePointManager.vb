''' <summary>
''' ClassSharePointManager
''' </summary>
''' <summary>
''' Reads and writes SharePoint rows. Each operation has a connection-string overload that opens and
''' disposes its own connection, and a connection overload that uses the caller's already open
''' connection. Errors are logged and reported as -1 or Nothing instead of being thrown.
''' </summary>
Public Class ClassSharePointManager
    Implements InterfaceSqlCommon(Of ClassSharePoint)
    '加一个tid
    Function AddTid(ByVal dbStr As String, ByVal tid As String, ByVal groupName As String) As Integer

        ' Opens a connection just for this call and hands it to the connection overload; an error
        ' while opening is logged and reported as -1.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return AddTid(sqlConn, tid, groupName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_AddTid")
        End Try
        Return (-1)
    End Function

    '加一个tid
    Function AddTid(ByVal sqlConn As SqlClient.SqlConnection, ByVal tid As String, ByVal groupName As String) As Integer
        Try
            ' The group's row is looked up by groupName alone; when there is no row, or the tid is
            ' already listed, nothing is written and -1 is returned.
            Dim s As ClassSharePoint = GetClassSharePointByGroupName(sqlConn, groupName)
            If s IsNot Nothing Then
                Dim lst As String = s.tidList
                ' Contains compares whole items of the split list, so tid "12" is not found in
                ' "112,3" and would be appended, giving "112,3,12".
                If lst.Split(","c).Contains(tid) = False Then
                    lst = lst + "," + tid
                    ' The joined text goes through FormatStringSplitByComma before it is stored,
                    ' because appending to an empty list gives a leading comma, as in ",7".
                    s.tidList = FormatStringSplitByComma(lst)
                    ' The result is whatever Update returns for the rewritten row.
                    Return Update(sqlConn, s)
                End If

            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_AddTid")
        End Try
        ' Also reached without an exception, when the group row is missing or already holds the
        ' tid.
        Return (-1)
    End Function

    Function RemoveTid(ByVal dbStr As String, ByVal tid As String, ByVal groupName As String) As Integer
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return RemoveTid(sqlConn, tid, groupName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_RemoveTid")
        End Try
        Return (-1)
    End Function

    Function RemoveTid(ByVal sqlConn As SqlClient.SqlConnection, ByVal tid As String, ByVal groupName As String) As Integer
        Try
            ' The lookup matches tid as a substring of tidList. With tid "2" and list "12,3" the
            ' row is found, but the filter below removes nothing and Update still runs.
            Dim s As ClassSharePoint = GetClassSharePointByTidGroupName(sqlConn, tid, groupName)
            If s IsNot Nothing Then
                ' Only the items equal to tid are dropped, e.g. "a,b,c" without "b" becomes "a,c".
                s.tidList = FormatStringSplitByComma(String.Join(",", s.tidList.Split(","c).Where(Function(x) x <> tid)))
                ' Every column of the row is rewritten and createDate is refreshed, even when the
                ' tid list is unchanged.
                Return Update(sqlConn, s)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_RemoveTid")
        End Try
        Return (-1)
    End Function
    Function Delete(ByVal dbStr As String, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Delete
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Delete(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_Delete")
        End Try
        Return (-1)
    End Function


    Function Delete(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Delete
        Try
            Dim sqlStr As String
            ' A row is removed only when both sn and shareMan match the object's values.
            sqlStr = "DELETE FROM SharePoint WHERE (sn = " & t.sn & ") AND (shareMan = " & t.shareMan & ")"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_Delete")
        End Try
        Return (-1)
    End Function


    Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).DeleteByFlag

    End Function

    Function DeleteByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).DeleteByFlag

    End Function

    Function GetClassByShareMan(ByVal dbStr As String, ByVal csn As Integer) As ClassSharePoint Implements InterfaceSqlCommon(Of ClassSharePoint).GetClassByFlag
        Return Nothing
    End Function

    Function GetClassByFlag(ByVal dbStr As String, ByVal flag As String) As ClassSharePoint Implements InterfaceSqlCommon(Of ClassSharePoint).GetClassByFlag
        Return Nothing
    End Function

    Function GetClassByShareMan(ByVal sqlConn As SqlClient.SqlConnection, ByVal csn As Integer) As ClassSharePoint Implements InterfaceSqlCommon(Of ClassSharePoint).GetClassByFlag
        Return Nothing
    End Function

    Function GetClassByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As String) As ClassSharePoint Implements InterfaceSqlCommon(Of ClassSharePoint).GetClassByFlag
        Return Nothing
    End Function

    ''' <summary>
    ''' Columns are read by name and converted implicitly. A DBNull or unconvertible value throws,
    ''' which is logged, and Nothing is returned; the list readers skip such rows.
    ''' </summary>
    Function GetClassFromReader(ByVal r As SqlClient.SqlDataReader) As ClassSharePoint
        Try
            Dim o As New ClassSharePoint
            With o
                .memo = r.Item("memo")
                .shareMan = r.Item("shareMan")
                .tidList = r.Item("tidList")
                .lat = r.Item("lat")
                .lng = r.Item("lng")
                .sn = r.Item("sn")
                .groupName = r.Item("groupName")
            End With
            Return o
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointFromReader")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Opens its own connection and runs the tid substring search below.
    ''' </summary>
    Function GetListByFlag(ByVal dbStr As String, ByVal tid As String) As List(Of ClassSharePoint) Implements InterfaceSqlCommon(Of ClassSharePoint).GetListByFlag
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassSharePointListByTid(sqlConn, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointListByTid")
        End Try
        Return Nothing
    End Function


    Function GetClassSharePointListByTid(ByVal sqlConn As SqlClient.SqlConnection, ByVal tid As String) As List(Of ClassSharePoint) Implements InterfaceSqlCommon(Of ClassSharePoint).GetListByFlag

        Try
            ' LIKE '%tid%' matches any row whose tidList contains the text anywhere, so tid "1"
            ' also matches "10,21". Only single quotes are doubled, so % and _ in tid still act as
            ' wildcards.
            Dim sqlStr As String = "SELECT * FROM  SharePoint where tidlist like '%" & SqlText(tid) & "%'"
            Using r As Data.SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetClassSharePointListByTid")
                Dim o As List(Of ClassSharePoint) = New List(Of ClassSharePoint)
                Dim oclass As ClassSharePoint
                ' Rows that fail conversion are left out, so the list can be shorter than the
                ' result set. No match gives an empty list, and Nothing is returned only after an
                ' exception.
                Do While r.Read
                    oclass = GetClassFromReader(r)

                    If oclass IsNot Nothing Then
                        o.Add(oclass)
                    End If
                Loop
                Return o
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointListByTid")
        End Try
        Return Nothing
    End Function
    Function GetClassSharePointByTidGroupName(ByVal dbStr As String, ByVal tid As String, groupName As String) As ClassSharePoint
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassSharePointByTidGroupName(sqlConn, tid, groupName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointByTidGroupName")
        End Try
        Return Nothing
    End Function

    Function GetClassSharePointByTidGroupName(ByVal sqlConn As SqlClient.SqlConnection, ByVal tid As String, groupName As String) As ClassSharePoint

        Try
            ' This uses the same substring test on tidList as above, plus an exact groupName
            ' match.
            Dim sqlStr As String = "SELECT * FROM  SharePoint where tidlist like '%" & SqlText(tid) & "%' and groupName='" & SqlText(groupName) & "'"
            Using r As Data.SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetClassSharePointByTidGroupName")
                Dim o As List(Of ClassSharePoint) = New List(Of ClassSharePoint)
                Do While r.Read

                    ' Returns on the first row read; the Using block disposes the reader on the
                    ' way out, and any further matching rows are ignored.
                    Return GetClassFromReader(r)

                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointByTidGroupName")
        End Try
        ' Nothing means either no matching row or a logged error; callers cannot tell these apart.
        Return Nothing
    End Function


    Function GetClassSharePointByGroupName(ByVal dbStr As String, ByVal groupName As String) As ClassSharePoint
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassSharePointByGroupName(sqlConn, groupName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointByGroupName")
        End Try
        Return Nothing
    End Function

    Function GetClassSharePointByGroupName(ByVal sqlConn As SqlClient.SqlConnection, ByVal groupName As String) As ClassSharePoint

        Try
            ' Only the first row with this groupName is used, and Insert relies on this lookup to
            ' keep one row per group.
            Dim sqlStr As String = "SELECT * FROM  SharePoint where groupName= '" & SqlText(groupName) & "'"
            Using r As Data.SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetClassSharePointByGroupName")
                Do While r.Read

                    Return GetClassFromReader(r)

                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassSharePointByGroupName")
        End Try
        Return Nothing
    End Function


    Function Insert(ByVal dbStr As String, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Insert
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_Insert")
        End Try
        Return (-1)
    End Function

    Function Insert(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Insert
        Try

            With t
                ' If a row with this groupName already exists, nothing is inserted and -1 is
                ' returned.
                Dim class2 As ClassSharePoint = GetClassSharePointByGroupName(sqlConn, t.groupName)

                If class2 Is Nothing Then
                    ' sn is not in the column list, so the new row's sn comes from the database;
                    ' memo, tidList and groupName are trimmed and have their quotes doubled.
                    Dim sqlStr As String = "INSERT INTO SharePoint (memo, shareMan, tidList, lat, lng , groupName)" &
                 "VALUES ('" & SqlText(Trim(t.memo)) & "'" &
                 "," & t.shareMan & "," &
                 "'" & SqlText(Trim(t.tidList)) & "'," &
                 "" & t.lat & "," & t.lng & ", '" &
                 SqlText(Trim(.groupName)) & "')"
                    Return SqlExecuteNonQuery(sqlConn, sqlStr)
                End If
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePointManager_Insert")
        End Try
        Return (-1)
    End Function


    Function Update(ByVal dbStr As String, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Update
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePoint_Update")
        End Try
        Return (-1)
    End Function


    Function Update(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassSharePoint) As Integer Implements InterfaceSqlCommon(Of ClassSharePoint).Update
        Try
            Dim sqlStr As String

            ' Unlike Insert, memo and tidList are stored untrimmed here; only groupName is
            ' trimmed. The row is chosen by sn alone, and createDate is set to the current local
            ' time.
            sqlStr = "UPDATE SharePoint  SET  memo ='" & SqlText(t.memo) & "'," &
                " shareMan =" & t.shareMan & ", tidList ='" & SqlText(t.tidList) &
                "', lat =" & t.lat & ", lng =" & t.lng & ", groupName ='" & SqlText(Trim(t.groupName)) & "',createDate='" & SqlDateText(Now) & "' where sn=" & t.sn

            Return SqlExecuteNonQuery(sqlConn, sqlStr)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePoint_Update")
        End Try
        Return (-1)
    End Function

    ''' <summary>
    ''' Opens its own connection for the shareMan list query below.
    ''' </summary>
    Function GetListByShareMan(ByVal dbStr As String, ByVal csn As Integer) As List(Of ClassSharePoint) Implements InterfaceSqlCommon(Of ClassSharePoint).GetListByFlag
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassListByShareMan(sqlConn, csn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByShareMan")
        End Try
        Return Nothing
    End Function

    Function GetClassListByShareMan(ByVal sqlConn As SqlClient.SqlConnection, ByVal csn As Integer) As List(Of ClassSharePoint) Implements InterfaceSqlCommon(Of ClassSharePoint).GetListByFlag
        Try
            ' shareMan is an integer, so it is matched exactly, not as a substring.
            Dim sqlText As String = "SELECT * FROM  SharePoint where shareMan=" & csn
            Dim os As New List(Of ClassSharePoint)
            Using r As Data.SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlText, "GetClassByShareMan")
                Dim oclass As ClassSharePoint
                Do While r.Read
                    oclass = GetClassFromReader(r)
                    If oclass IsNot Nothing Then
                        os.Add(oclass)
                    End If

                Loop
            End Using
            ' Returns an empty list when no row has this shareMan; Nothing is returned only after
            ' a logged error.
            Return os
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByShareMan")
        End Try
        Return Nothing
    End Function

    '转义SQL字符串中的单引号
    Private Shared Function SqlText(ByVal value As String) As String
        ' Each single quote is doubled, so it's becomes it''s inside a quoted SQL literal.
        Return Replace(value, "'", "''")
    End Function
End Class
