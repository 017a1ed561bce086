Imports System.Data.SqlClient
Namespace ZenriRen
Public Class ClassZenriRenTransitReceivePartyManager

    ''' <summary>
    ''' Same pattern as GetClassByLineID: the caller supplies an open connection and gets the first
    ''' row with an equal UNLOAD_DESC. No match, or a logged exception, gives Nothing. Only
    ''' unload_id and UNLOAD_DESC are copied from the row.
    ''' </summary>
    Public Function GetClassByUNLOAD_DESC(ByVal sqlConn As SqlConnection, ByVal unloadDesc As String) As ClassZenriRenTransitReceiveParty
        Try
            Using cmd As New SqlCommand("select top 1 * from ZenriRenTransitReceiveParty where UNLOAD_DESC=@UNLOAD_DESC", sqlConn)
                cmd.Parameters.AddWithValue("@UNLOAD_DESC", unloadDesc)
                Using reader As SqlDataReader = cmd.ExecuteReader
                    If reader.Read Then
                        Return New ClassZenriRenTransitReceiveParty With {.unload_id = isIntDbNull(reader, "unload_id"), .UNLOAD_DESC = isStrDbNull(reader, "UNLOAD_DESC")}
                    End If
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenriRenTransitReceivePartyManager_GetClassByUNLOAD_DESC")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
