Imports System.Data.SqlClient

''' <summary>
''' Finds the stored AddrInfo row closest to a coordinate by searching a square box around it and
''' ranking the rows inside.
''' </summary>
Public Class ClassAddrManager
    ''' <summary>
    ''' Half-width of the box per unit of jd, so the default jd of 10 searches 0.001 degrees each
    ''' way in both longitude and latitude.
    ''' </summary>
    Private Const DegreePerJd As Decimal = 0.0001D

    ''' <summary>
    ''' Opens its own connection, delegates to the overload below and disposes the connection on
    ''' return; a failure is logged and yields Nothing.
    ''' </summary>
    Public Function GetAddrInRect(ByVal lng As Decimal, ByVal lat As Decimal, ByVal dbStr As String, Optional ByVal jd As Integer = 10) As ClassAddr
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetAddrInRect(lng, lat, sqlConn, jd)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAddrManager_GetAddrInRect")
        End Try
        Return Nothing
    End Function

    Public Function GetAddrInRect(ByVal lng As Decimal, ByVal lat As Decimal, ByVal sqlConn As SqlConnection, Optional ByVal jd As Integer = 10) As ClassAddr
        Try
            ' jd 10 gives d = 0.001, so a point at lng 120.5 matches rows from 120.499 to 120.501.
            Dim d As Decimal = jd * DegreePerJd
            Using cmd As New SqlCommand("select sn, lng, lat, addr from AddrInfo where lng >= @minLng and lng <= @maxLng and lat >= @minLat and lat <= @maxLat", sqlConn)
                cmd.Parameters.AddWithValue("@minLng", lng - d)
                cmd.Parameters.AddWithValue("@maxLng", lng + d)
                cmd.Parameters.AddWithValue("@minLat", lat - d)
                cmd.Parameters.AddWithValue("@maxLat", lat + d)
                Dim best As ClassAddr = Nothing
                Dim bestDist As Decimal = Decimal.MaxValue
                Using r As SqlDataReader = cmd.ExecuteReader
                    Do While r.Read
                        Dim a As New ClassAddr With {.sn = isIntDbNull(r, "sn"), .lng = isDecimalDbNull(r, "lng"), .lat = isDecimalDbNull(r, "lat"), .Addr = isStrDbNull(r, "addr")}
                        ' Squared planar distance in degrees is enough for ranking: offsets of
                        ' 0.0003 and 0.0004 give 0.00000025. Strict less-than keeps the first of
                        ' equally near rows.
                        Dim dist As Decimal = (a.lng - lng) * (a.lng - lng) + (a.lat - lat) * (a.lat - lat)
                        If dist < bestDist Then
                            best = a
                            bestDist = dist
                        End If
                    Loop
                End Using
                ' Nothing when no row falls inside the box.
                Return best
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAddrManager_GetAddrInRect")
        End Try
        Return Nothing
    End Function
End Class
