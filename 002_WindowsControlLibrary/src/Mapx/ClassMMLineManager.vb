Imports System.Data.SqlClient

Namespace Mapx
    ''' <summary>
    ''' Loads zone polygons from the TaxiZone table, with rows ordered by sn. One path filters by
    ''' company id on a connection it opens itself, and the other filters by centersn on a
    ''' connection the caller has already opened. Both paths pass the reader to ReadZones. An
    ''' exception is logged and gives Nothing, while no matching rows give an empty list.
    ''' </summary>
    Public Class ClassMMLineManager
        Public Function CmdGetZoneListOldByCompanyid(ByVal dbStr As String, ByVal companyId As String) As List(Of MMLine)
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    Using cmd As New SqlCommand("select * from TaxiZone where companyID=@companyID order by sn", sqlConn)
                        cmd.Parameters.AddWithValue("@companyID", companyId)
                        Using r = cmd.ExecuteReader
                            Return ReadZones(r)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMMLineManager_CmdGetZoneListOldByCompanyid")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The connection must be open with no other reader active on it, and it is left open
        ''' afterwards.
        ''' </summary>
        Public Function CmdGetZoneListOld(ByVal centersn As Integer, ByVal sqlConn As SqlConnection, ByVal tag As Object, ByVal isWriteLog As Boolean, ByVal isShow As Boolean) As List(Of MMLine)
            Try
                Using cmd As New SqlCommand("select * from TaxiZone where centersn=@centersn order by sn", sqlConn)
                    cmd.Parameters.AddWithValue("@centersn", centersn)
                    Using r = cmd.ExecuteReader
                        Return ReadZones(r)
                    End Using
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMMLineManager_CmdGetZoneListOld")
            End Try
            Return Nothing
        End Function

        Private Function ReadZones(ByVal r As SqlDataReader) As List(Of MMLine)
            Dim zones As New List(Of MMLine)
            While r.Read
                Dim zone As New MMLine
                ' Rows that FromStrForTrans rejects are skipped, but a DBNull points or infoName
                ' makes CStr throw and ends the whole load.
                If zone.FromStrForTrans(New String() {CStr(r("points")), Trim(CStr(r("infoName")))}, 0) Then
                    zones.Add(zone)
                End If
            End While
            Return zones
        End Function
    End Class
End Namespace
