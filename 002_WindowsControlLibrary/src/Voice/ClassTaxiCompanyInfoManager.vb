Imports System.Data.SqlClient

Namespace Voice
    Public Class ClassTaxiCompanyInfoManager
        ''' <summary>
        ''' Company info keyed by companyID. Init stores the trimmed id that GetClassFromReader
        ''' produces.
        ''' </summary>
        Private companyHash As Hashtable = Hashtable.Synchronized(New Hashtable)

        ''' <summary>
        ''' Builds a new table and swaps it in only after the read finishes, so a failed load leaves
        ''' the old cache in place. GetClassFromReader catches its own errors and returns Nothing,
        ''' so a bad row is skipped instead of aborting the load. When two rows share an id, the
        ''' later row wins.
        ''' </summary>
        Public Sub Init(ByVal dbStr As String)
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    Dim newHash As Hashtable = Hashtable.Synchronized(New Hashtable)
                    Using r = SqlGetReader(sqlConn, "select * from taxicompanyinfo", "ClassTaxiCompanyInfoManager_Init")
                        While r.Read
                            Dim ci As ClassTaxiCompanyInfo = GetClassFromReader(r)
                            If ci IsNot Nothing Then newHash(ci.companyID) = ci
                        End While
                    End Using
                    companyHash = newHash
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCompanyInfoManager_Init")
            End Try
        End Sub

        ''' <summary>
        ''' A snapshot list that later cache changes do not affect. Its order follows the Hashtable
        ''' and is not defined.
        ''' </summary>
        Public Function GetCompanyInfoList() As List(Of ClassTaxiCompanyInfo)
            Return companyHash.Values.Cast(Of ClassTaxiCompanyInfo).ToList
        End Function

        ''' <summary>
        ''' Never touches the database, so a company missing from the cache gives Nothing.
        ''' </summary>
        Public Function GetCompanyInfoByCompanyIDOnlyCache(ByVal companyID As String) As ClassTaxiCompanyInfo
            Return companyHash.Item(companyID)
        End Function

        ''' <summary>
        ''' Read-through lookup: a cache miss queries the database, and a found row is added under
        ''' companyID exactly as passed. Not-found results are not cached, so a missing id queries
        ''' the database on every call.
        ''' </summary>
        Public Function GetCompanyInfoByCompanyID(ByVal companyID As String, ByVal dbStr As String) As ClassTaxiCompanyInfo
            Dim ci As ClassTaxiCompanyInfo = companyHash.Item(companyID)
            If ci Is Nothing Then
                ci = GetClassByCompanyID(dbStr, companyID)
                If ci IsNot Nothing Then companyHash(companyID) = ci
            End If
            Return ci
        End Function

        ''' <summary>
        ''' Opens and owns its own connection and returns only the first matching row. No match, or
        ''' any error, gives Nothing.
        ''' </summary>
        Public Function GetClassByCompanyID(ByVal dbStr As String, ByVal companyID As String) As ClassTaxiCompanyInfo
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    Using cmd As New SqlCommand("select * from taxicompanyinfo where companyID=@companyID", sqlConn)
                        cmd.Parameters.AddWithValue("@companyID", companyID)
                        Using r = cmd.ExecuteReader
                            While r.Read
                                ' Returning from inside the Using blocks still disposes the
                                ' reader, the command and the connection.
                                Return GetClassFromReader(r)
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCompanyInfoManager_GetClassByCompanyID")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the caller's connection, which must already be open, and never closes it. Only the
        ''' first matching row is returned, and errors give Nothing.
        ''' </summary>
        Public Function GetClassByCentersn(ByVal sqlConn As SqlConnection, ByVal centersn As Integer) As ClassTaxiCompanyInfo
            Try
                Using cmd As New SqlCommand("select * from taxicompanyinfo where centersn=@centersn", sqlConn)
                    cmd.Parameters.AddWithValue("@centersn", centersn)
                    Using r = cmd.ExecuteReader
                        While r.Read
                            Return GetClassFromReader(r)
                        End While
                    End Using
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCompanyInfoManager_GetClassByCentersn")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps one row to a company object, trimming each string column. Any conversion failure,
        ''' such as CStr on DBNull, is logged and gives Nothing instead of throwing.
        ''' </summary>
        Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassTaxiCompanyInfo
            Try
                Dim ci As New ClassTaxiCompanyInfo
                With ci
                    .companyID = Trim(CStr(r("companyID")))
                    .companyName = Trim(CStr(r("companyName")))
                    .shortName = Trim(CStr(r("shortName")))
                    .servicePhone = Trim(CStr(r("servicePhone")))
                    .servicePhone2 = Trim(CStr(r("servicePhone2")))
                    .addr = Trim(CStr(r("addr")))
                    .contactMan = Trim(CStr(r("contactMan")))
                    .contactManPhone = Trim(CStr(r("contactManPhone")))
                    .fei = CDbl(r("fei"))
                    .isSendSms = CBool(r("isSendSms"))
                    .isEnable = CBool(r("isEnable"))
                    .isEnableLoadOffAccept = CBool(r("isEnableLoadOffAccept"))
                    .isLoadOnReverse = CBool(r("isLoadOnReverse"))
                    .beginDate = CDate(r("beginDate"))
                    .endDate = CDate(r("endDate"))
                    .createDate = CDate(r("createDate"))
                    .updateDate = CDate(r("updateDate"))
                    ' The column is converted to Byte first and then cast to the enum. A value
                    ' outside 0..255 makes CByte throw.
                    .taxiCallMode = CType(CByte(r("taxiCallMode")), EnumTaxiCompanyCallMode)
                    .payMode = CType(CByte(r("payMode")), EnumTaxiPayMode)
                    .microMsgLink = Trim(CStr(r("microMsgLink")))
                    .aliPayLink = Trim(CStr(r("aliPayLink")))
                End With
                Return ci
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCompanyInfoManager_GetClassFromReader")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
