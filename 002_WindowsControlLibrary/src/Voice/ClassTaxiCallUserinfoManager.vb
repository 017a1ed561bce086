Imports System.Data.SqlClient

Namespace Voice
    Public Class ClassTaxiCallUserinfoManager
        ''' <summary>
        ''' A cache keyed by phone. Init replaces it wholesale instead of editing it.
        ''' </summary>
        Private userHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        Private ReadOnly writeLog As Boolean

        Public Sub New(ByVal isWriteLog As Boolean)
            writeLog = isWriteLog
        End Sub

        ''' <summary>
        ''' Fills a new table and swaps the reference only after every row has been read, so readers
        ''' never see a half-loaded cache. Any failure, such as a DBNull column making CStr throw,
        ''' aborts the whole load, keeps the previous cache and logs the error. When two rows share
        ''' a phone, the later row wins.
        ''' </summary>
        Public Sub Init(ByVal dbStr As String)
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    Dim newHash As Hashtable = Hashtable.Synchronized(New Hashtable)
                    Using r = SqlGetReader(sqlConn, "select * from taxiCallUserinfo", "ClassTaxiCallUserinfoManager_Init")
                        While r.Read
                            Dim ui As New ClassTaxiCallUserinfo
                            With ui
                                .phone = CStr(r("phone"))
                                .userType = CType(CByte(r("userType")), EnumTaxiUserType)
                                .companyID = CStr(r("companyID"))
                                .reviewStatus = CType(CByte(r("reviewStatus")), EnumReviewStatus)
                                .userName = CStr(r("userName"))
                                .vno = CStr(r("vno"))
                            End With
                            newHash(ui.phone) = ui
                        End While
                    End Using
                    userHash = newHash
                    If writeLog Then My.Application.Log.WriteEntry(String.Format("taxiCallUserinfo:{0}", newHash.Count))
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallUserinfoManager_Init")
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing for an unknown phone. A Nothing phone makes Hashtable throw
        ''' ArgumentNullException.
        ''' </summary>
        Public Function GetDriverInfoByPhone(ByVal phone As String) As ClassTaxiCallUserinfo
            Return userHash.Item(phone)
        End Function
    End Class
End Namespace
