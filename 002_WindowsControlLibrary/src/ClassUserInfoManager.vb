Imports System.Data.SqlClient

Public Class ClassUserInfoManager
    ''' <summary>
    ''' Returns centersn's own rows plus every row below them in the BelongsTo hierarchy. After a
    ''' logged error it returns Nothing, so callers must tell that apart from an empty list.
    ''' </summary>
    Public Function GetAllUserinfoListInCentersn(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal isWriteLog As Boolean) As List(Of ClassUserInfo)
        Try
            Dim allUsers As New List(Of ClassUserInfo)
            ' Every user row is loaded once, so the tree walk below runs entirely in memory.
            Using r = SqlGetReader(sqlConn, "select Centersn, BelongsTo, UserName from UserInfo", "GetAllUserinfoListInCentersn")
                While r.Read
                    allUsers.Add(New ClassUserInfo With {.CenterSN = CInt(r("Centersn")), .BelongsTo = CInt(r("BelongsTo")), .UserName = Trim(CStr(r("UserName")))})
                End While
            End Using
            ' Seeds the result with rows whose CenterSN equals centersn. An unknown centersn gives
            ' an empty list.
            Dim result As List(Of ClassUserInfo) = (From u In allUsers Where u.CenterSN = centersn).ToList
            Dim i As Integer = 0
            ' Breadth-first walk: result grows while it is being scanned, so appended children are
            ' expanded in turn. For example, A(1), B(2, BelongsTo 1) and C(3, BelongsTo 2) with
            ' centersn 1 give A, B, C.
            While i < result.Count
                Dim parentSn As Integer = result(i).CenterSN
                For Each u In allUsers
                    ' Rows that point to themselves are skipped. Contains compares references, so
                    ' no row is added twice and a cycle cannot loop forever.
                    If u.BelongsTo = parentSn AndAlso u.CenterSN <> parentSn AndAlso Not result.Contains(u) Then result.Add(u)
                Next
                i += 1
            End While
            If isWriteLog Then
                My.Application.Log.WriteEntry(String.Format("GetAllUserinfoListInCentersn,centersn:{0},count:{1}", centersn, result.Count))
            End If
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassUserInfoManager_GetAllUserinfoListInCentersn")
        End Try
        Return Nothing
    End Function
End Class
