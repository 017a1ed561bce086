' Stores and reads per-terminal work-day settings in the WorkDaySet table, where a row is
' identified by terminalid plus workDay and carries a binary data blob. Each operation has an
' overload that takes a connection string, opens and disposes its own connection, and delegates to
' the overload that takes an already open SqlConnection. Writes return the affected-row count, or
' -1 after logging; reads return the first matching ClassWorkDaySet, or Nothing.
Imports System.Data.SqlClient
Imports ClassLibraryGB
Public Class ClassWorkDaySetManager
    ''' <summary>
    ''' Replaces the data blob of the row that matches both terminalid and workDay; a result of 0
    ''' means no such row exists yet, which is the case InsertWorkDaySet covers. The order in which
    ''' parameters are added does not matter because SqlClient binds them by name.
    ''' </summary>
    Public Function UpdateWorkDaySet(ByVal tid As String, ByVal workDay As Integer, ByVal data() As Byte, ByVal sqlCon As SqlConnection) As Integer
        Try
            Using newCmd As New System.Data.SqlClient.SqlCommand()
                With newCmd
                    .Connection = sqlCon
                    .CommandText = "UPDATE WorkDaySet SET  data = @data where terminalid=@tid and workDay=@wd"
                    .Parameters.AddWithValue("@tid", tid)
                    .Parameters.AddWithValue("@data", data)
                    .Parameters.AddWithValue("@wd", workDay)
                    Return .ExecuteNonQuery
                End With
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateWorkDaySet")
        End Try
        Return -1
    End Function
    Public Function UpdateWorkDaySet(ByVal tid As String, ByVal workDay As Integer, ByVal data() As Byte, dbStr As String) As Integer
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return UpdateWorkDaySet(tid, workDay, data, sqlCon)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateWorkDaySet")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Adds a new row whose three values map to terminalid, workDay and data by parameter name;
    ''' returns 1 when the row is written.
    ''' </summary>
    Public Function InsertWorkDaySet(ByVal tid As String, ByVal workDay As Integer, ByVal data() As Byte, ByVal sqlConn As SqlConnection) As Integer
        Try
            Using newCmd As New System.Data.SqlClient.SqlCommand()
                With newCmd
                    .Connection = sqlConn
                    .CommandText = "INSERT INTO WorkDaySet (terminalid, workDay, data) VALUES (@tid,@wd,@data)"
                    .Parameters.AddWithValue("@tid", tid)
                    .Parameters.AddWithValue("@wd", workDay)
                    .Parameters.AddWithValue("@data", data)
                    Return .ExecuteNonQuery
                End With
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsetWorkDaySet")
        End Try
        Return -1
    End Function
    Public Function InsertWorkDaySet(ByVal tid As String, ByVal workDay As Integer, ByVal data() As Byte, ByVal dbStr As String) As Integer
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return InsertWorkDaySet(tid, workDay, data, sqlCon)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsetWorkDaySet")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' workDay is an Integer, so appending it to the SQL text yields only digits and an optional
    ''' minus sign, while tid goes through a parameter with null turned into an empty string.
    ''' Returns the first matching row, or Nothing.
    ''' </summary>
    Public Function GetWorkDaySetByTid(tid As String, ByVal workDay As Integer, ByVal sqlConn As SqlConnection) As ClassWorkDaySet
        Try
            Dim sqlStr As String = "select * from WorkDaySet where terminalid=@tid and workDay=" & workDay
            Using newCmd As New SqlCommand(sqlStr, sqlConn)
                newCmd.Parameters.AddWithValue("@tid", If(tid, ""))
                Using newRd As SqlDataReader = newCmd.ExecuteReader
                    While newRd.Read
                        Return GetClassWorkDaySetFromDataReader(newRd)
                    End While
                End Using
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWorkDaySetByTid")

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The argument order differs from the connection overload: the connection string comes second
    ''' and workDay third, and the call reorders them when delegating.
    ''' </summary>
    Public Function GetWorkDaySetByTid(tid As String, ByVal dbStr As String, workDay As Integer) As ClassWorkDaySet
        Try
            Using sqlCon As New SqlConnection(dbStr)
                sqlCon.Open()
                Return GetWorkDaySetByTid(tid, workDay, sqlCon)
            End Using
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetWorkDaySetByTid")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the current row into a ClassWorkDaySet by column name without advancing the reader. A
    ''' DBNull or missing column throws; the exception is logged and the method returns Nothing.
    ''' </summary>
    Public Function GetClassWorkDaySetFromDataReader(r As SqlDataReader) As ClassWorkDaySet
        Try
            Dim wxs As New ClassWorkDaySet
            With wxs
                .createDate = r("createDate")
                .data = r("data")
                .Sn = r("Sn")
                .terminalid = r("terminalid")
                .workDay = r("workDay")
            End With
            Return wxs
        Catch ex As System.Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassWorkDaySetFromDataReader")

        End Try
        Return Nothing
    End Function
End Class
