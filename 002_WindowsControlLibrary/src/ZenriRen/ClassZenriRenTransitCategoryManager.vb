Imports System.Data.SqlClient
Namespace ZenriRen
Public Class ClassZenriRenTransitCategoryManager

    ''' <summary>
    ''' Uses the caller's connection, which must already be open; the method neither opens nor
    ''' closes it. Returns the first row whose Line_Id equals lineID; with top 1 and no ORDER BY,
    ''' any one of several matching rows may come back. Returns Nothing when no row matches or
    ''' anything throws, and the exception is logged.
    ''' </summary>
    Public Function GetClassByLineID(ByVal sqlConn As SqlConnection, ByVal lineID As String) As ClassZenriRenTransitCategory
        Try
            Using cmd As New SqlCommand("select top 1 * from ZenriRenTransitCategory where Line_Id=@Line_Id", sqlConn)
                cmd.Parameters.AddWithValue("@Line_Id", lineID)
                Using reader As SqlDataReader = cmd.ExecuteReader
                    If reader.Read Then
                        Dim t As New ClassZenriRenTransitCategory
                        With t
                            .Line_Id = isStrDbNull(reader, "Line_Id")
                            .OutTransitCarrier = isStrDbNull(reader, "OutTransitCarrier")
                            .OutTransitImei = isStrDbNull(reader, "OutTransitImei")
                            .OutTransitVehicleNo = isStrDbNull(reader, "OutTransitVehicleNo")
                            .OutTransitTerminalid = isStrDbNull(reader, "OutTransitTerminalid")
                            .OutTransitMan = isStrDbNull(reader, "OutTransitMan")
                        End With
                        ' The Using blocks dispose the reader and the command on this early return
                        ' as well.
                        Return t
                    End If
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenriRenTransitCategoryManager_GetClassByLineID")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
