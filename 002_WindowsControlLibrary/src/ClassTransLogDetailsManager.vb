' Reads and writes transLogDetails rows for InterfaceSqlCommon. Reading goes from
' GetListByTransLogIndex, which builds a select on transLogIndex, through the reader loop to
' GetClassFromReader, which maps each row. Writing goes from Insert, which builds INSERT text and
' runs it through SqlExecuteNonQuery. Each working operation has a connection-string overload that
' opens its own connection and hands it to the SqlConnection overload. Exceptions are logged
' through My.Application.Log and turned into Nothing or -1 instead of being rethrown.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class ClassTransLogDetailsManager
    Implements InterfaceSqlCommon(Of ClassTransLogDetails)


#Region "Delete"

    Public Function Delete(dbStr As String, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Delete

    End Function

    Public Function Delete(sqlConn As SqlConnection, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Delete

    End Function

    Public Function DeleteByFlag(dbStr As String, flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).DeleteByFlag

    End Function

    Public Function DeleteByFlag(sqlConn As SqlConnection, flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).DeleteByFlag

    End Function

#End Region

#Region "GetClass"

    Public Function GetClassByFlag(dbStr As String, flag As Integer) As ClassTransLogDetails Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetClassByFlag

    End Function

    Public Function GetClassByFlag(dbStr As String, flag As String) As ClassTransLogDetails Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetClassByFlag

    End Function

    Public Function GetClassByFlag(sqlConn As SqlConnection, flag As Integer) As ClassTransLogDetails Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetClassByFlag

    End Function

    Public Function GetClassByFlag(sqlConn As SqlConnection, flag As String) As ClassTransLogDetails Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetClassByFlag

    End Function

    ''' <summary>
    ''' Columns are read by name, and each Object from r.Item is converted on assignment. A DBNull
    ''' value, a missing column or a failed conversion throws, is logged, and yields Nothing for
    ''' that row. lat, lng, endLat, endLng, endZoneName and materialName are not read, so they keep
    ''' their constructor defaults.
    ''' </summary>
    Public Function GetClassFromReader(r As SqlDataReader) As ClassTransLogDetails
        Try
            Dim t As New ClassTransLogDetails
            With t
                .createDate = r.Item("createDate")
                .inDate = r.Item("inDate")
                .inOil = r.Item("inOil")
                .inWeight = r.Item("inWeight")
                .outDate = r.Item("outDate")
                .outOil = r.Item("outOil")
                .outWeight = r.Item("outWeight")
                .runIndex = r.Item("runIndex")
                .sn = r.Item("sn")
                .transLogIndex = r.Item("transLogIndex")
                .zoneName = r.Item("zoneName")
            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassFromReader")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The Using block closes the connection even though the Return happens inside it. If opening
    ''' or querying fails, the result is Nothing rather than an empty list, so callers must tell the
    ''' two apart.
    ''' </summary>
    Public Function GetListByTransLogIndex(dbStr As String, transLogINdex As Integer) As List(Of ClassTransLogDetails)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByTransLogIndex(sqlConn, transLogINdex)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByTransLogIndex")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Private, so it can only be reached through an InterfaceSqlCommon reference. It treats the
    ''' integer flag as a transLogIndex.
    ''' </summary>
    Private Function GetListByFlag(dbStr As String, transLogINdex As Integer) As System.Collections.Generic.List(Of ClassTransLogDetails) Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetListByFlag
        Return GetListByTransLogIndex(dbStr, transLogINdex)
    End Function
    Public Function GetListByFlag(dbStr As String, flag As String) As List(Of ClassTransLogDetails) Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetListByFlag

    End Function

    Public Function GetListByTransLogIndex(sqlConn As SqlConnection, transLogINdex As Integer) As List(Of ClassTransLogDetails)
        Try
            ' The index is an Integer, so only digits and a minus sign go into the SQL text. For
            ' example, 7 gives "select * from transLogDetails where transLogIndex=7".
            Dim sql As String = "select * from transLogDetails where transLogIndex=" & transLogINdex
            ' The reader is disposed when the Using block ends, before the caller gets the list.
            Using r As SqlDataReader = SqlGetReader(sqlConn, sql, "GetListByTransLogIndex")
                Dim insList As New List(Of ClassTransLogDetails)
                While r.Read
                    '' get Class

                    Dim tmpIns As ClassTransLogDetails = GetClassFromReader(r)
                    ' Rows that GetClassFromReader could not map are dropped without notice, so
                    ' the list can be shorter than the row count. When no rows match, the list is
                    ' empty, not Nothing.
                    If tmpIns IsNot Nothing Then
                        insList.Add(tmpIns)
                    End If
                End While
                Return insList

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByTransLogIndex")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same mapping as the connection-string variant, but on a connection the caller owns and must
    ''' open first.
    ''' </summary>
    Private Function GetListByFlag(sqlConn As SqlConnection, transLogINdex As Integer) As System.Collections.Generic.List(Of ClassTransLogDetails) Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetListByFlag
        Return GetListByTransLogIndex(sqlConn, transLogINdex)
    End Function
    Public Function GetListByFlag(sqlConn As SqlConnection, flag As String) As List(Of ClassTransLogDetails) Implements InterfaceSqlCommon(Of ClassTransLogDetails).GetListByFlag

    End Function
#End Region

    ''' <summary>
    ''' Opens its own connection. On failure the exception is logged and the function returns -1.
    ''' </summary>
    Public Function Insert(dbStr As String, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Insert
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogDetailsManager_ Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Works on a connection the caller has opened and does not close it. It returns whatever
    ''' SqlExecuteNonQuery returns, or -1 if an exception is caught here. sn is not in the column
    ''' list either, so its value in the object is never written. Dates go through SqlDateText and
    ''' are wrapped in quotes.
    ''' </summary>
    Public Function Insert(sqlConn As SqlConnection, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Insert
        Try
            With t
                ' The column list and the value list must stay in the same order. zoneName is
                ' trimmed and its quotes are doubled. Decimals are turned into text with the current
                ' culture, so the server must read that format. materialName,
                ' endZoneName and the coordinates are not stored.
                Dim sql As String = " INSERT INTO transLogDetails  (transLogIndex, zoneName, inWeight, outWeight, inDate, outDate, inOil, outOil, createDate, runIndex) " & _
                    " VALUES    " & _
                    " (" & .transLogIndex & ",'" & Replace(Trim(.zoneName), "'", "''") & "'," & .inWeight & "," & .outWeight & ",'" & SqlDateText(.inDate) & "','" & SqlDateText(.outDate) & "'," & .inOil & "," & .outOil & ",'" & SqlDateText(.createDate) & "'," & .runIndex & ")"
                Return SqlExecuteNonQuery(sqlConn, sql)

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogDetailsManager_ Insert")
        End Try
        Return -1
    End Function
#Region "Update"

    Public Function Update(dbStr As String, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Update

    End Function

    Public Function Update(sqlConn As SqlConnection, t As ClassTransLogDetails) As Integer Implements InterfaceSqlCommon(Of ClassTransLogDetails).Update

    End Function

#End Region

End Class
