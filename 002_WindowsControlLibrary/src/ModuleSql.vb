Imports System.Data.SqlClient

''' <summary>
''' Thin wrappers that run SQL text on a connection the caller has opened. They log any exception
''' under a name and return a sentinel instead of throwing. Alongside them are readers that pull one
''' named field from a record and map DBNull to a default. GetDbValue indexes the record late-bound
''' by name, so it works with any object that has a string indexer, such as a SqlDataReader or
''' DataRow.
''' </summary>
Public Module ModuleSql

    Public Function SqlGetReader(ByVal sqlConn As SqlConnection, ByVal sqlStr As String, ByVal funcName As String) As SqlDataReader
        Try
            Using cmd As New SqlCommand(sqlStr, sqlConn)
                ' Disposing the command leaves the reader open. The caller owns the reader and
                ' must close it before running another command on the same connection.
                Return cmd.ExecuteReader
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, funcName)
        End Try
        Return Nothing
    End Function

    Public Function SqlExecuteNonQuery(ByVal sqlConn As SqlConnection, ByVal sqlStr As String) As Integer
        Try
            Using cmd As New SqlCommand(sqlStr, sqlConn)
                ' A -1 on failure can't be told apart from the -1 that ExecuteNonQuery itself
                ' returns for statements other than INSERT, UPDATE and DELETE.
                Return cmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SqlExecuteNonQuery")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' A date as SQL text in ISO 8601, which SQL Server reads the same way under any language or
    ''' date format setting, whatever the culture of this machine. Like the culture's own date
    ''' text it stops at the second, as terminal times do.
    ''' </summary>
    Public Function SqlDateText(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function SqlGetExecuteScalar(ByVal sqlConn As SqlConnection, ByVal sqlStr As String) As Object
        Try
            Using cmd As New SqlCommand(sqlStr, sqlConn)
                ' Nothing also comes back when the query yields no rows, while a null first cell
                ' gives DBNull.
                Return cmd.ExecuteScalar
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SqlGetExecuteScalar")
        End Try
        Return Nothing
    End Function

    Friend Function GetDbValue(ByVal record As Object, ByVal name As String) As Object
        Dim v As Object = record(name)
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return v
    End Function

    Public Function isStrDbNull(ByVal record As Object, ByVal name As String) As String
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return ""
        Return CStr(v)
    End Function

    Public Function isIntDbNull(ByVal record As Object, ByVal name As String) As Integer
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return 0
        ' CInt rounds halves to even, so 2.5 becomes 2.
        Return CInt(v)
    End Function

    Public Function isDecimalDbNull(ByVal record As Object, ByVal name As String) As Decimal
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return 0
        Return CDec(v)
    End Function

    Public Function isBooleanDbNull(ByVal record As Object, ByVal name As String) As Boolean
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return False
        Return CBool(v)
    End Function

    Public Function isVtypeDbNull(ByVal record As Object) As Integer
        Return isIntDbNull(record, "VehicleType")
    End Function

End Module
