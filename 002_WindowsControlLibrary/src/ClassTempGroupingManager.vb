Imports System.Data.SqlClient

''' <summary>
''' Lists the vehicles in a temporary group. A connection-string overload opens a connection and
''' delegates to the overload that takes an open connection.
''' </summary>
Public Class ClassTempGroupingManager
    Public Function GetVehicleListByGroupID(ByVal dbStr As String, ByVal tempGroupID As Integer) As List(Of ClassVehicleInfo)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetVehicleListByGroupID(sqlConn, tempGroupID)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTempGroupingManager_GetVehicleListByGroupID")
        End Try
        Return Nothing
    End Function

    Public Function GetVehicleListByGroupID(ByVal sqlConn As SqlConnection, ByVal tempGroupID As Integer) As List(Of ClassVehicleInfo)
        Try
            ' Joining through TempGrouping returns each vehicle once per membership row, so a
            ' duplicated row yields a duplicated vehicle.
            Dim sql As String = "SELECT Vehicle.* FROM Vehicle INNER JOIN TempGrouping ON Vehicle.VehicleSN = TempGrouping.VehicleSN WHERE TempGrouping.tempGroupID=@tempGroupID"
            Using cmd As New SqlCommand(sql, sqlConn)
                cmd.Parameters.AddWithValue("@tempGroupID", tempGroupID)
                Using r = cmd.ExecuteReader
                    Dim result As New List(Of ClassVehicleInfo)
                    While r.Read
                        ' A row for which GetVehicleInfoFromReader returns Nothing is skipped, so
                        ' the list can be shorter than the row count.
                        Dim vi As ClassVehicleInfo = ClassVehicleInfoManager.GetVehicleInfoFromReader(r, False)
                        If vi IsNot Nothing Then result.Add(vi)
                    End While
                    Return result
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTempGroupingManager_GetVehicleListByGroupID")
        End Try
        ' An empty group gives an empty list while any failure gives Nothing, so callers can tell
        ' the two apart.
        Return Nothing
    End Function
End Class
