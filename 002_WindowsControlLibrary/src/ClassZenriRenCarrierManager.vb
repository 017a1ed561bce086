Imports System.Data.SqlClient

Public Class ClassZenriRenCarrierManager

    ''' <summary>
    ''' Returns the carriers whose name matches exactly, in sn order. It gives an empty list when
    ''' none match, or Nothing after a logged error.
    ''' </summary>
    Public Function GetListByCarrier_name(ByVal sqlConn As SqlConnection, ByVal carrier_name As String) As List(Of ClassZenriRenCarrier)
        Try
            Dim list As New List(Of ClassZenriRenCarrier)
            ' Expects sqlConn to be open already. The name is passed as a parameter, so it never
            ' becomes part of the SQL text, and only two columns are copied into each result.
            Using cmd As New SqlCommand("select * from ZenriRenCarrier where carrier_name=@carrier_name order by sn", sqlConn)
                cmd.Parameters.AddWithValue("@carrier_name", carrier_name)
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        list.Add(New ClassZenriRenCarrier With {.carrier_name = isStrDbNull(reader, "carrier_name"), .carrier_num = isStrDbNull(reader, "carrier_num")})
                    End While
                End Using
            End Using
            Return list
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenriRenCarrierManager_GetListByCarrier_name")
        End Try
        Return Nothing
    End Function

End Class
