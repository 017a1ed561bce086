Imports System.Data.SqlClient

''' <summary>
''' Looks up the fare settings that apply to a terminal. A connection-string overload opens a
''' connection and delegates to the overload that takes an open connection.
''' </summary>
Public Class ClassTaxiFeeSetManager
    Public Function GetClassByTid(ByVal dbStr As String, ByVal tid As String) As ClassTaxiFeeSetReport
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByTid(sqlConn, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeeSetManager_GetClassByTid")
        End Try
        Return Nothing
    End Function

    Public Function GetClassByTid(ByVal sqlConn As SqlConnection, ByVal tid As String) As ClassTaxiFeeSetReport
        Try
            ' The terminal ID leads to its vehicle, the vehicle to its grouping row, and that
            ' row's center to the TaxiFeeSet row. A terminal missing any of these links gets
            ' Nothing.
            Dim sql As String = "SELECT TaxiFeeSet.* FROM TaxiFeeSet INNER JOIN _Grouping ON TaxiFeeSet.centersn = _Grouping.CenterSN " &
                "INNER JOIN Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN WHERE Vehicle.TerminalID=@tid"
            Using cmd As New SqlCommand(sql, sqlConn)
                cmd.Parameters.AddWithValue("@tid", tid)
                Using r = cmd.ExecuteReader
                    ' Only the first row is returned, and with several matches and no ORDER BY,
                    ' which row comes back is not fixed.
                    While r.Read
                        ' A null column makes a cast throw, which is logged, and the result is
                        ' Nothing.
                        Return New ClassTaxiFeeSetReport With {.sn = CInt(r("sn")), .centersn = CInt(r("centersn")), .dayStartPrice = CDec(r("dayStartPrice")),
                            .dayPrice = CDec(r("dayPrice")), .dayGBPrice = CDec(r("dayGBPrice")), .nightStartPrice = CDec(r("nightStartPrice")),
                            .nightPrice = CDec(r("nightPrice")), .nightStartTime = CStr(r("nightStartTime")), .nightEndTime = CStr(r("nightEndTime")),
                            .startDistance = CDec(r("startDistance")), .distance = CDec(r("distance"))}
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeeSetManager_GetClassByTid")
        End Try
        Return Nothing
    End Function
End Class
