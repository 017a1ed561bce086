Imports System.Data.SqlClient

Namespace Voice
    Public Class ClassZipCodeManager
        ''' <summary>
        ''' Starts empty, so lookups return Nothing until InitFromDB succeeds. The list is only ever
        ''' replaced whole, never edited in place.
        ''' </summary>
        Private zipCodeList As New List(Of ClassZipCode)

        Public Sub InitFromDB(ByVal dbStr As String)
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    ' Rows go into a separate list, so a failed read leaves the old list in use.
                    ' If the query or any row throws (CStr of a DBNull column, for one), the
                    ' exception is logged and zipCodeList keeps its previous contents.
                    Dim newList As New List(Of ClassZipCode)
                    Using r = SqlGetReader(sqlConn, "select * from zipcode", "ClassZipCodeManager_InitFromDB")
                        While r.Read
                            newList.Add(New ClassZipCode With {.zipCode = Trim(CStr(r("zipCode"))), .cityName = Trim(CStr(r("cityName"))), .regionName = Trim(CStr(r("regionName")))})
                        End While
                    End Using
                    zipCodeList = newList
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZipCodeManager_InitFromDB")
            End Try
        End Sub

        ''' <summary>
        ''' Scans in list order, and any region match beats every city match: for an address holding
        ''' one entry's regionName and another's cityName, the region entry is returned. Matching is
        ''' a plain substring test and empty names are skipped. A null or empty address, no match or
        ''' an error gives Nothing.
        ''' </summary>
        Public Function GetServerZipCode(ByVal addr As String) As ClassZipCode
            Try
                If String.IsNullOrEmpty(addr) Then Return Nothing
                For Each z As ClassZipCode In zipCodeList
                    If z.regionName.Length > 0 AndAlso addr.Contains(z.regionName) Then Return z
                Next
                For Each z As ClassZipCode In zipCodeList
                    If z.cityName.Length > 0 AndAlso addr.Contains(z.cityName) Then Return z
                Next
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZipCodeManager_GetServerZipCode")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the matched entry's cityName even when the match came through regionName. With no
        ''' match or an empty cityName, the address comes back unchanged.
        ''' </summary>
        Public Function CompactAddrXian(ByVal addr As String) As String
            Try
                Dim z As ClassZipCode = GetServerZipCode(addr)
                If z IsNot Nothing AndAlso z.cityName.Length > 0 Then
                    Return ModulePublicFunction.GetCompactAddr(addr, z.cityName)
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZipCodeManager_CompactAddrXian")
            End Try
            Return addr
        End Function
    End Class
End Namespace
