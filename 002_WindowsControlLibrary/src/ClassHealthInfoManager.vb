' Maps ClassHealthInfo objects to rows of the SQL Server healthinfo table. Each operation has two
' overloads. The connection-string overload opens its own SqlConnection inside Using and passes it
' to the overload that takes an open connection, which does the real work. GetList builds a
' filtered SELECT, reads it with SqlGetReader and turns each row into an object through
' GetClassFromReader. Insert writes one row with a parameterized command. Exceptions are caught
' and logged as Critical, so callers see failure only as Nothing or -1.
Imports System.Data.SqlClient
Public Class ClassHealthInfoManager
    Implements InterfaceSqlCommon(Of ClassHealthInfo)

    Public Overloads Function Delete(ByVal dbStr As String, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Delete

    End Function
    Public Overloads Function Delete(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Delete

    End Function

    Public Overloads Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).DeleteByFlag

    End Function
    Public Overloads Function DeleteByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).DeleteByFlag

    End Function

    Public Overloads Function GetClassByFlag(ByVal dbStr As String, ByVal flag As Integer) As ClassHealthInfo Implements InterfaceSqlCommon(Of ClassHealthInfo).GetClassByFlag

    End Function
    Public Overloads Function GetClassByFlag(ByVal dbStr As String, ByVal flag As String) As ClassHealthInfo Implements InterfaceSqlCommon(Of ClassHealthInfo).GetClassByFlag

    End Function
    Public Overloads Function GetClassByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As ClassHealthInfo Implements InterfaceSqlCommon(Of ClassHealthInfo).GetClassByFlag

    End Function
    Public Overloads Function GetClassByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As String) As ClassHealthInfo Implements InterfaceSqlCommon(Of ClassHealthInfo).GetClassByFlag

    End Function

    ''' <summary>
    ''' 由SqlDataReader获取一个ClassHealthInfo对象
    ''' </summary>
    ''' <param name="r"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassHealthInfo
        ' Columns are looked up by name, so the query must return all six columns. A missing
        ' column or a DBNull value throws, is logged, and the method returns Nothing instead of a
        ' partly filled object.
        Try
            Dim t = New ClassHealthInfo()
            With t
                .createDate = r("createDate")
                .healthId = r("healthId")
                .healthInfo = r("healthInfo")
                .sn = r("sn")
                .terminalid = r("terminalid")
                .humanName = r("humanName")

            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHealthInfoManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function

    Public Overloads Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As System.Collections.Generic.List(Of ClassHealthInfo) Implements InterfaceSqlCommon(Of ClassHealthInfo).GetListByFlag

    End Function

    Public Overloads Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As System.Collections.Generic.List(Of ClassHealthInfo) Implements InterfaceSqlCommon(Of ClassHealthInfo).GetListByFlag

    End Function
    Public Overloads Function GetListByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As System.Collections.Generic.List(Of ClassHealthInfo) Implements InterfaceSqlCommon(Of ClassHealthInfo).GetListByFlag

    End Function
    Public Overloads Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As System.Collections.Generic.List(Of ClassHealthInfo) Implements InterfaceSqlCommon(Of ClassHealthInfo).GetListByFlag

    End Function

    Public Overloads Function GetList(ByVal dbStr As String, ByVal tidList As String, ByVal healthidList As String) As System.Collections.Generic.List(Of ClassHealthInfo)
        Try
            ' Using closes the connection even when the inner call returns or throws.
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' The list is fully read before this Return leaves the Using, so disposing the
                ' connection does not cut the read short.
                Return GetList(sqlConn, tidList, healthidList)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHealthInfoManager_ GetList")
        End Try
        Return Nothing
    End Function
    Public Overloads Function GetList(ByVal sqlConn As SqlConnection, ByVal tidList As String, ByVal healthidList As String) As System.Collections.Generic.List(Of ClassHealthInfo)
        Try
            Dim mylist = New System.Collections.Generic.List(Of ClassHealthInfo)
            ' tidList goes through GetSQLStatementsSplitWithComma, and the result is placed into
            ' the IN (...) clause exactly as returned.
            Dim tids = GetSQLStatementsSplitWithComma(tidList)
            ' Keeps only entries that parse as integers and normalizes them. For example, " 3,
            ' x,05,," splits into " 3", " x", "05", "", "", keeps 3 and 5, and joins them to
            ' "3,5". A Nothing list is treated as an empty string.
            Dim healthIds = String.Join(",", If(healthidList, "").Split(","c).Where(Function(s) Integer.TryParse(s.Trim(), Nothing)).Select(Function(s) Integer.Parse(s.Trim()).ToString()))
            ' With no valid ids, the IN () clause would be invalid SQL, so an empty list is
            ' returned without querying.
            If healthIds.Length = 0 Then
                Return mylist
            End If
            Dim sqlstr = "SELECT * FROM healthinfo where terminalid in(" & tids & ") and healthId in (" & healthIds & ")"
            Using reader = SqlGetReader(sqlConn, sqlstr, "ClassHealthInfoManager_ GetList")
                Do While reader.Read()
                    Dim t = Me.GetClassFromReader(reader)
                    ' A row that fails mapping has already been logged by GetClassFromReader. It
                    ' is skipped so the remaining rows are still returned.
                    If t IsNot Nothing Then
                        mylist.Add(t)
                    End If
                Loop
            End Using
            Return mylist
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHealthInfoManager_ GetList")
        End Try
        ' Nothing means an error occurred. An empty list means the query matched nothing.
        Return Nothing
    End Function

    Public Overloads Function Insert(ByVal dbStr As String, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Insert
        Try
            With t
                Using sqlConn As New SqlClient.SqlConnection(dbStr)
                    sqlConn.Open()
                    ' The connection opened here lives only for this single insert.
                    Return Me.Insert(sqlConn, t)
                End Using
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHealthInfoManager_ Insert")
        End Try
        Return -1
    End Function
    Public Overloads Function Insert(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Insert
        Try
            With t
                ' sn is left out because the table assigns it as an auto-increment key.
                Dim str = "INSERT INTO healthinfo " & _
                          " (terminalid, healthId, healthInfo, createDate, humanName) " & _
                          " VALUES " & _
                          " (@terminalid, @healthId, @healthInfo, @createDate, @humanName)"

                Using cmd As New SqlCommand(str, sqlConn)
                    ' Surrounding spaces are removed from the terminal id before it is stored.
                    cmd.Parameters.AddWithValue("@terminalid", Trim(.terminalid))
                    ' The enum is stored as its integer value, which is what GetClassFromReader
                    ' reads back.
                    cmd.Parameters.AddWithValue("@healthId", CInt(t.healthId))
                    cmd.Parameters.AddWithValue("@healthInfo", If(t.healthInfo, ""))
                    ' The stored createDate is the time of the insert, not the createDate held in
                    ' t.
                    cmd.Parameters.AddWithValue("@createDate", Now())
                    cmd.Parameters.AddWithValue("@humanName", If(.humanName, ""))
                    ' Returns the affected row count, 1 for one inserted row. The -1 below signals
                    ' a logged exception.
                    Return cmd.ExecuteNonQuery()
                End Using
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHealthInfoManager_ Insert")
        End Try
        Return -1
    End Function

    Public Overloads Function Update(ByVal dbStr As String, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Update

    End Function
    Public Overloads Function Update(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassHealthInfo) As Integer Implements InterfaceSqlCommon(Of ClassHealthInfo).Update

    End Function
End Class
