''' <summary>
''' FLOW_ID
'''流程编号 
''' </summary>
''' <remarks></remarks>
Public Class ClassCAR_APPLY_FLOWManager
    Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW)

    ''' <summary>
    ''' Opens its own connection from the connection string, runs the connection overload, and
    ''' disposes the connection on return. Any exception, including a failed Open, is logged and
    ''' turns into -1.
    ''' </summary>
    Public Function Delete(ByVal dbStr As String, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Delete
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Delete(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Delete")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Returns the result of ModuleSql.SqlExecuteNonQuery, or -1 after a logged exception. A t of
    ''' Nothing throws inside the Try, so it also gives -1.
    ''' </summary>
    Public Function Delete(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Delete
        Try
            ' FLOW_ID is not trimmed here, unlike in DeleteByFLOW_ID, so a leading space stays
            ' part of the match. Doubling quotes turns A'1 into the literal 'A''1', which keeps
            ' the value inside the SQL string.
            Dim sqlstr As String = "delete from CAR_APPLY_FLOW where FLOW_ID='" & Replace(t.FLOW_ID, "'", "''") & "'"
            Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Delete")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Works like Delete, but is keyed by a raw FLOW_ID string. After a logged exception the
    ''' function ends without a Return, so it yields 0, the Integer default, rather than -1.
    ''' </summary>
    Public Function DeleteByFLOW_ID(ByVal dbStr As String, ByVal flag As String) As Integer
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return DeleteByFLOW_ID(sqlConn, flag)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_DeleteByFLOW_ID")
        End Try
    End Function

    ''' <summary>
    ''' Trims flag and doubles its single quotes before matching, so " A'1 " becomes 'A''1'. On a
    ''' logged exception it yields 0, as the string overload above does.
    ''' </summary>
    Public Function DeleteByFLOW_ID(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As String) As Integer
        Try
            Dim sqlstr As String = "delete from CAR_APPLY_FLOW where FLOW_ID='" & Replace(Trim(flag), "'", "''") & "'"
            Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_DeleteByFLOW_ID")
        End Try
    End Function

    Public Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).DeleteByFlag

        Try
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_DeleteByFLOW_ID")
        End Try
    End Function

    Public Function DeleteByFLOW_ID(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).DeleteByFlag

        Try
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_DeleteByFLOW_ID")
        End Try
    End Function


    Public Function GetClassByFlag(ByVal dbStr As String, ByVal flag As Integer) As ClassCAR_APPLY_FLOW Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetClassByFlag
        Try

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a connection and delegates to the connection overload. It returns Nothing when no row
    ''' matches or after a logged exception.
    ''' </summary>
    Public Function GetClassByFLOW_ID(ByVal dbStr As String, ByVal FLOW_ID As String) As ClassCAR_APPLY_FLOW Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetClassByFlag
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByFLOW_ID(sqlConn, FLOW_ID)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetClassByFLOW_ID")
        End Try
        Return Nothing
    End Function

    Public Function GetClassByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As ClassCAR_APPLY_FLOW Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetClassByFlag
        Try

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetClassByFLOW_ID")
        End Try
        Return Nothing
    End Function

    Public Function GetClassByFLOW_ID(ByVal sqlConn As SqlClient.SqlConnection, ByVal FLOW_ID As String) As ClassCAR_APPLY_FLOW Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetClassByFlag
        Try

            Dim sqlStr As String = "select * from  CAR_APPLY_FLOW where FLOW_ID='" & Replace(Trim(FLOW_ID), "'", "''") & "'"
            Using r As SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlStr, "GetClassByFLOW_ID")

                ' The Return inside the loop leaves after the first row, so at most one record is
                ' built even if FLOW_ID repeats. With no rows the loop is skipped and Nothing is
                ' returned. The Using disposes the reader on both paths.
                While r.Read
                    Return GetClassFromReader(r)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetClassByFLOW_ID")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The caller must already have moved r onto a row with Read. Each assignment converts
    ''' implicitly from Object, so a DBNull or a missing column throws. That exception is logged and
    ''' the whole record comes back as Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As SqlClient.SqlDataReader) As ClassCAR_APPLY_FLOW
        Try
            Dim t As New ClassCAR_APPLY_FLOW
            With t
                ' CREATE_TIME is a String property, so whatever type the column holds is converted
                ' to text here.
                .CREATE_TIME = r("CREATE_TIME")
                .DESCRIPTION = r("DESCRIPTION")
                .FLOW_ID = r("FLOW_ID")
                .FLOW_NAME = r("FLOW_NAME")
                .LEADER_ORG_CODE = r("LEADER_ORG_CODE")
                .LEADER_ORG_NAME = r("LEADER_ORG_NAME")
                ' LIMIT_DAYS is Int32, so a non-numeric value or one outside that range throws and
                ' the record becomes Nothing.
                .LIMIT_DAYS = r("LIMIT_DAYS")
            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetClassFromReader")
        End Try
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As List(Of ClassCAR_APPLY_FLOW) Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetListByFlag
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()

            End Using 
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_")
        End Try
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As String) As List(Of ClassCAR_APPLY_FLOW) Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetListByFlag
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_")
        End Try
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As Integer) As List(Of ClassCAR_APPLY_FLOW) Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetListByFlag
        Try
           
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_")
        End Try
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal sqlConn As SqlClient.SqlConnection, ByVal flag As String) As List(Of ClassCAR_APPLY_FLOW) Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).GetListByFlag
        Try
            
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_")
        End Try
        Return Nothing
    End Function




    ''' <summary>
    ''' Opens a connection and delegates to the connection overload. It returns Nothing on failure
    ''' and an empty list when no rows match.
    ''' </summary>
    Public Function GetListByFlowNameorgCode(ByVal dbStr As String, ByVal flowName As String, ByVal orgCode As String) As List(Of ClassCAR_APPLY_FLOW)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()

                Return GetListByFlowNameorgCode(sqlConn, flowName, orgCode)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetListByFlowNameorgCode")
        End Try
        Return Nothing
    End Function
    Public Function GetListByFlowNameorgCode(ByVal sqlConn As SqlClient.SqlConnection, ByVal flowName As String, ByVal orgCode As String) As List(Of ClassCAR_APPLY_FLOW)
        Try


            ' Each argument is trimmed, quote-doubled and wrapped in % signs, so both filters are
            ' substring matches. For example, flowName " a " with orgCode "01" gives FLOW_NAME
            ' like '%a%' and LEADER_ORG_CODE like '%01%'. An empty argument matches every non-null
            ' value. Any % or _ inside an argument still acts as a LIKE wildcard.
            Dim sqlStr As String = "select * from  CAR_APPLY_FLOW where FLOW_NAME like '%" & Replace(Trim(flowName), "'", "''") & "%' and LEADER_ORG_CODE like '%" & Replace(Trim(orgCode), "'", "''") & "%'"
            Dim result As New List(Of ClassCAR_APPLY_FLOW)
            Dim m As ClassCAR_APPLY_FLOW
            Using r As SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlStr, "ClassCAR_APPLY_FLOWManager_GetListByFlowNameorgCode")

                While r.Read

                    ' Rows that GetClassFromReader cannot convert come back as Nothing and are
                    ' skipped here. The list can therefore hold fewer items than there are
                    ' matching rows, and those failures show only in the log.
                    m = GetClassFromReader(r)
                    If m Is Nothing = False Then
                        result.Add(m)
                    End If

                End While
                ' Returning inside the Using still disposes the reader before the list reaches the
                ' caller.
                Return result
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_GetListByFlowNameorgCode")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Wraps the connection overload in its own connection, as Delete does. It returns -1 after a
    ''' logged failure.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Insert
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' FLOW_ID comes from t, so inserting an existing FLOW_ID either adds a second row or fails at
    ''' the database. Such a failure reaches the caller only as -1. A t of Nothing also gives -1.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Insert
        Try
            With t
                ' CREATE_TIME comes from Now, not from t. Every string field is trimmed and
                ' quote-doubled; a Nothing field is stored as ''. LIMIT_DAYS is written unquoted as
                ' a number.
                Dim sqlstr As String = "INSERT INTO CAR_APPLY_FLOW (FLOW_ID, FLOW_NAME, LEADER_ORG_CODE, LEADER_ORG_NAME, LIMIT_DAYS, CREATE_TIME, DESCRIPTION)" &
   "VALUES  ('" & Replace(Trim(.FLOW_ID), "'", "''") & "','" & Replace(Trim(.FLOW_NAME), "'", "''") & "','" & Replace(Trim(.LEADER_ORG_CODE), "'", "''") & "','" & Replace(Trim(.LEADER_ORG_NAME), "'", "''") & "'," &
    CStr(.LIMIT_DAYS) & ",'" & SqlDateText(Now) & "','" & Replace(Trim(.DESCRIPTION), "'", "''") & "')"
                Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Wraps the connection overload in its own connection. It returns -1 after a logged failure.
    ''' </summary>
    Public Function Update(ByVal dbStr As String, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Update
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Update")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Rewrites every column except FLOW_ID on the row whose FLOW_ID equals t's trimmed FLOW_ID.
    ''' Strings are trimmed and quote-doubled as in Insert. CREATE_TIME is set to Now on each update
    ''' and t.CREATE_TIME is ignored, so the column holds the time of the last save.
    ''' </summary>
    Public Function Update(ByVal sqlConn As SqlClient.SqlConnection, ByVal t As ClassCAR_APPLY_FLOW) As Integer Implements InterfaceSqlCommon(Of ClassCAR_APPLY_FLOW).Update
        Try
            With t
                Dim sqlstr As String = "UPDATE    CAR_APPLY_FLOW " & _
" SET FLOW_NAME ='" & Replace(Trim(.FLOW_NAME), "'", "''") & "', " & _
"LEADER_ORG_CODE ='" & Replace(Trim(.LEADER_ORG_CODE), "'", "''") & "', " & _
"LEADER_ORG_NAME ='" & Replace(Trim(.LEADER_ORG_NAME), "'", "''") & "', " & _
   "LIMIT_DAYS =" & CStr(.LIMIT_DAYS) & ", " & _
"CREATE_TIME ='" & SqlDateText(Now) & "', " & _
"DESCRIPTION ='" & Replace(Trim(.DESCRIPTION), "'", "''") & "' " & _
"WHERE     (FLOW_ID = '" & Replace(Trim(.FLOW_ID), "'", "''") & "')"

                Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCAR_APPLY_FLOWManager_Update")
        End Try
        Return -1
    End Function

End Class
''' <summary>
''' 流程设置类
''' </summary>
''' <remarks></remarks>
Public Class ClassCAR_APPLY_FLOW
    ''' <summary>
    ''' 流程编号 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FLOW_ID As String
    ''' <summary>
    ''' 流程名称
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FLOW_NAME As String
    ''' <summary>
    ''' 审批领导
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LEADER_ORG_CODE As String
    ''' <summary>
    ''' Filled from its own column. Only LEADER_ORG_CODE takes part in the search in
    ''' GetListByFlowNameorgCode, and nothing here checks that the name and code agree.
    ''' </summary>
    Public Property LEADER_ORG_NAME As String
    ''' <summary>
    ''' 限制时间
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LIMIT_DAYS As Int32
    ''' <summary>
    ''' 创建时间
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CREATE_TIME As String
    ''' <summary>
    ''' 描述
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DESCRIPTION As String


End Class
