' Keeps an in-memory cache of sensor configuration rows grouped by terminal id, and offers SQL
' Server reads and writes on the OcSensorConfig table plus reading and emptying of
' OcSensorConfigTmp. InitHash must run first: it saves the connection string and fills the cache
' from one full query. EnableMonitor then attaches a change monitor whose event lists changed
' rows, and the handler reloads each named terminal through GetListByTid. Database methods come in
' pairs: the connection-string overload opens and disposes a connection and delegates to the
' SqlConnection overload. Failures are logged and turned into -1 or Nothing rather than thrown to
' the caller.
Imports System.Data.SqlClient
Imports ClassLibraryGB
Public Class ClassOCSensorConfigManager
    Implements InterfaceSqlCommon(Of ClassOCSensorConfig)

#Region "监测"
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on the change handler attaches as soon as
    ''' EnableMonitor assigns it; until then no change events arrive and the cache changes only
    ''' through InitHash.
    ''' </summary>
    Private WithEvents dbMonitor As ClassMonitorOcSensorConfigTmpChange
    ''' <summary>
    ''' Maps each terminal id to its List of ClassOCSensorConfig. The synchronized wrapper makes
    ''' single reads and writes safe between lookups and the change handler, but it does not cover a
    ''' caller iterating a list it got back.
    ''' </summary>
    Private sensorConfigHash As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Connection string saved by InitHash and reused by the change handler for every reload.
    ''' </summary>
    Dim _dbStr As String = ""
    ''' <summary>
    ''' If the monitor constructor throws, the exception is only logged and dbMonitor keeps its
    ''' previous value, so the caller gets no sign that change monitoring is off.
    ''' </summary>
    Public Sub EnableMonitor(ByVal monitorConn As SqlConnection, ByVal monitorDBStr As String, ByVal isWriteLog As Boolean)
        Try
            dbMonitor = New ClassMonitorOcSensorConfigTmpChange(monitorConn, monitorDBStr, isWriteLog)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "EnableMonitor")
        End Try
    End Sub
    ''' <summary>
    ''' Each entry in the list is one changed row carrying its oprState; a terminal that appears in
    ''' several entries is reloaded once per entry. An exception on one entry stops processing of
    ''' all later entries in the same event.
    ''' </summary>
    Private Sub dbMonitor_OCSensorConfigChangeEvent(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlNotificationEventArgs, ByVal ocSensorConfigList As System.Collections.Generic.List(Of ClassOCSensorConfig)) Handles dbMonitor.OCSensorConfigChangeEvent
        Try
            For Each oc As ClassOCSensorConfig In ocSensorConfigList
                Select Case oc.oprState
                    Case EnumDatabaseOprState.insert
                        ' All three states do the same thing: reload every row for the terminal
                        ' and replace its entry. A delete that removes the last row leaves an
                        ' empty list, and a failed reload leaves Nothing. GetListByTid matches
                        ' with LIKE, so rows of other terminals whose ids contain this tid are
                        ' dropped from the reload.
                        sensorConfigHash(oc.terminalid) = GetListByTid(_dbStr, oc.terminalid)?.Where(Function(c) c.terminalid = oc.terminalid).ToList
                    Case EnumDatabaseOprState.update
                        sensorConfigHash(oc.terminalid) = GetListByTid(_dbStr, oc.terminalid)?.Where(Function(c) c.terminalid = oc.terminalid).ToList
                    Case EnumDatabaseOprState.delete
                        sensorConfigHash(oc.terminalid) = GetListByTid(_dbStr, oc.terminalid)?.Where(Function(c) c.terminalid = oc.terminalid).ToList
                End Select
            Next

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "dbMonitor_OCSensorConfigChangeEvent")
        End Try
    End Sub
    ''' <summary>
    ''' Must run before GetConfigFromHash or any change event. Calling it again throws on the first
    ''' terminal id already cached, because Hashtable.Add rejects existing keys and nothing here
    ''' catches that.
    ''' </summary>
    Public Sub InitHash(ByVal dbStr As String)
        _dbStr = dbStr
        ' An empty tid turns the LIKE pattern into one that matches every row with a non-null
        ' terminalid, so this is a single read of the whole table.
        Dim configList As List(Of ClassOCSensorConfig) = GetListByTid(dbStr, "")
        ' When the query failed, the cache stays empty and the only trace is the log entry.
        If configList Is Nothing = False Then
            ' Groups rows by terminal: rows for terminals A, A and B give two cache entries, A
            ' holding two configs and B holding one.
            Dim tidList As List(Of String) = configList.Select(Function(oc) oc.terminalid).Distinct.ToList
            For Each e In tidList
                Dim listByTid = configList.Select(Function(oc As ClassOCSensorConfig) oc).Where(Function(oc) oc.terminalid = e).ToList
                sensorConfigHash.Add(e, listByTid)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the cached list object itself, so changes made by the caller change the cache. A
    ''' terminal that is not cached gives Nothing; a Nothing tid makes the Hashtable throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function GetConfigFromHash(ByVal tid As String) As List(Of ClassOCSensorConfig)
        Return sensorConfigHash.Item(tid)
    End Function
    ''' <summary>
    ''' Returns a new list that still holds the cached objects. An empty list means the terminal is
    ''' cached but has no sensor of that type, while Nothing means the terminal is not cached or its
    ''' last reload failed.
    ''' </summary>
    Public Function GetConfigFromHash(ByVal tid As String, ByVal sensorType As EnumExternalDeviceIDF3) As List(Of ClassOCSensorConfig)
        Dim configList As List(Of ClassOCSensorConfig) = sensorConfigHash.Item(tid)
        If configList Is Nothing = False Then
            configList = configList.Select(Function(oc As ClassOCSensorConfig) oc).Where(Function(oc) oc.sensorType = sensorType).ToList
        End If
        Return configList
    End Function
    ''' <summary>
    ''' Narrows by terminal, then type, then sensorID, and returns the first match, so if duplicates
    ''' exist the order of the cached list decides which one is returned. Any miss at either step
    ''' gives Nothing.
    ''' </summary>
    Public Function GetConfigFromHash(ByVal tid As String, ByVal sensorType As EnumExternalDeviceIDF3, ByVal sensorID As Integer) As ClassOCSensorConfig
        Dim configList As List(Of ClassOCSensorConfig) = GetConfigFromHash(tid, sensorType)
        If configList Is Nothing = False AndAlso configList.Count > 0 Then
            configList = configList.Select(Function(oc As ClassOCSensorConfig) oc).Where(Function(oc) oc.sensorID = sensorID).ToList
            If configList Is Nothing = False AndAlso configList.Count > 0 Then
                Return configList(0)
            End If
        End If
        Return Nothing
    End Function
#End Region
#Region "操作临时表"
    Public Function GetListFromTmp(ByVal dbStr As String) As List(Of ClassOCSensorConfig)
        Try
            ' The Using block disposes the connection even when Return leaves from inside it, and
            ' the same holds for every connection-string overload below.
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListFromTmp(sqlconn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetListFromTmp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads every row of the temporary table, including oprState. A row that fails to map is
    ''' logged inside GetClassFromReaderTmp and skipped, so the result can be shorter than the
    ''' table. Nothing comes back only when the query or the reading itself throws.
    ''' </summary>
    Public Function GetListFromTmp(ByVal sqlConn As SqlConnection) As List(Of ClassOCSensorConfig)
        Try
            Dim sqlStr As String = "select * FROM OcSensorConfigTmp "
            Dim result As New List(Of ClassOCSensorConfig)
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetListFromTmp")
                Do While r.Read
                    Dim config As ClassOCSensorConfig = GetClassFromReaderTmp(r)
                    If config Is Nothing = False Then
                        result.Add(config)
                    End If
                Loop
            End Using
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetListFromTmp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Empties the temporary table. -1 means opening the connection or running the statement threw.
    ''' </summary>
    Public Function truncateTmp(ByVal dbStr As String) As Integer
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return truncateTmp(sqlconn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ truncateTmp")
        End Try
        Return -1
    End Function
    Public Function truncateTmp(ByVal sqlConn As SqlConnection) As Integer
        Try
            Dim sqlStr As String = "truncate table OcSensorConfigTmp"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ truncateTmp")
        End Try
        Return -1
    End Function

#End Region
#Region "删除"
    ''' <summary>
    ''' Deletes the one row whose sn equals t.sn; every other field of t is ignored. The result is
    ''' whatever SqlExecuteNonQuery reports, or -1 when an exception occurred.
    ''' </summary>
    Public Function Delete(ByVal dbStr As String, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Delete
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return Delete(sqlconn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Delete")
        End Try
        Return -1
    End Function
    Public Function Delete(ByVal sqlConn As SqlConnection, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Delete
        Try
            Dim sqlstr As String
            sqlstr = "DELETE FROM OcSensorConfig where sn=" & t.sn
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Delete")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Implements the interface's DeleteByFlag by treating the flag as the sn key and delegating to
    ''' DeleteBySn.
    ''' </summary>
    Public Function DeleteByFlag(ByVal dbStr As String, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).DeleteByFlag
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return DeleteBySn(sqlconn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ DeleteBySn")
        End Try
        Return -1
    End Function
    Public Function DeleteBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).DeleteByFlag
        Try
            Dim sqlstr As String
            sqlstr = "DELETE FROM OcSensorConfig where sn=" & sn
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ DeleteBySn")
        End Try
        Return -1
    End Function
#End Region
#Region "查询"
    ''' <summary>
    ''' Implements the interface's GetClassByFlag by treating the flag as the sn key and delegating
    ''' to GetClassBySn.
    ''' </summary>
    Public Function GetClassByFlag(ByVal dbStr As String, ByVal sn As Integer) As ClassOCSensorConfig Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetClassByFlag
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetClassBySn(sqlconn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassBySn")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first row read, which leaves both the loop and the reader at once. With no
    ''' matching sn the loop body never runs and Nothing is returned; a row that fails to map also
    ''' gives Nothing.
    ''' </summary>
    Public Overloads Function GetClassBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As ClassOCSensorConfig Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetClassByFlag
        Try
            Dim sqlStr As String = "select * FROM OcSensorConfig where sn=" & sn
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetClassBySn")
                Do While r.Read
                    Return GetClassFromReader(r)
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassBySn")
        End Try
        Return Nothing
    End Function
    Public Overloads Function GetClassByTidSensorID(ByVal dbStr As String, ByVal sensorID As Integer, ByVal tid As String) As ClassOCSensorConfig
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetClassByTidSensorID(sqlconn, sensorID, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassByTidSensorID")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' tid is trimmed and its single quotes doubled before it is placed inside the quoted literal,
    ''' and sensorID is written as its digits. Only the first matching row is returned.
    ''' </summary>
    Public Overloads Function GetClassByTidSensorID(ByVal sqlConn As SqlConnection, ByVal sensorID As Integer, ByVal tid As String) As ClassOCSensorConfig
        Try
            Dim sqlStr As String = "select * FROM OcSensorConfig" _
                & " where sensorID=" & sensorID _
                & " and terminalid='" & Replace(Trim(tid), "'", "''") & "'"
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetClassByTidSensorID")
                Do While r.Read
                    Return GetClassFromReader(r)
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassByTidSensorID")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 不使用
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As ClassOCSensorConfig Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetClassByFlag
        Return Nothing
    End Function
    ''' <summary>
    ''' 不使用
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As ClassOCSensorConfig Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetClassByFlag
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps the current reader row to a new object. A null or wrongly typed column makes its cast
    ''' throw, and the row then gives Nothing after logging, never a partly filled object.
    ''' sensorType is first converted to a Byte, so the column value must fit in 0 to 255; a stored
    ''' 3 becomes the enum member with value 3. oprState is not read here and keeps its default.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassOCSensorConfig
        Try
            Dim result As New ClassOCSensorConfig
            With result
                .createDate = CDate(r.Item("createDate"))
                .displayName = CStr(r.Item("displayName"))
                .installPos = CStr(r.Item("installPos"))
                .sensorID = CInt(r.Item("sensorID"))
                .sn = CInt(r.Item("sn"))
                .terminalid = CStr(r.Item("terminalid"))
                .sensorType = CType(CType(r.Item("sensorType"), Byte), EnumExternalDeviceIDF3)
            End With
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same mapping as GetClassFromReader, plus oprState, a column only the temporary table has,
    ''' which tells whether the row was an insert, an update or a delete.
    ''' </summary>
    Public Function GetClassFromReaderTmp(ByVal r As SqlDataReader) As ClassOCSensorConfig
        Try
            Dim result As New ClassOCSensorConfig
            With result
                .createDate = CDate(r.Item("createDate"))
                .displayName = CStr(r.Item("displayName"))
                .installPos = CStr(r.Item("installPos"))
                .sensorID = CInt(r.Item("sensorID"))
                .sn = CInt(r.Item("sn"))
                .terminalid = CStr(r.Item("terminalid"))
                .sensorType = CType(CType(r.Item("sensorType"), Byte), EnumExternalDeviceIDF3)
                .oprState = CType(CType(r.Item("oprState"), Byte), EnumDatabaseOprState)
            End With
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 不使用
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As System.Collections.Generic.List(Of ClassOCSensorConfig) Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetListByFlag
        Return Nothing
    End Function
    ''' <summary>
    ''' Called by InitHash with an empty tid and by the change handler with a single terminal id.
    ''' Nothing means the connection or the query failed, while an empty list means no rows matched.
    ''' </summary>
    Public Function GetListByTid(ByVal dbStr As String, ByVal tid As String) As List(Of ClassOCSensorConfig) Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetListByFlag
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListByTid(sqlconn, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetListByTid")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 不使用
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByFlagNotUse(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As Integer) As System.Collections.Generic.List(Of ClassOCSensorConfig) Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetListByFlag
        Return Nothing
    End Function
    ''' <summary>
    ''' tid is wrapped in % wildcards and is not trimmed, so the match is a substring search: tid 12
    ''' matches terminal ids 12, 123 and A12. Single quotes are doubled; % and _ inside tid keep
    ''' their LIKE meaning.
    ''' </summary>
    Public Function GetListByTid(ByVal sqlConn As SqlConnection, ByVal tid As String) As List(Of ClassOCSensorConfig) Implements InterfaceSqlCommon(Of ClassOCSensorConfig).GetListByFlag
        Try
            Dim sqlstr = "select * FROM OcSensorConfig where terminalid like '%" & Replace(tid, "'", "''") & "%'"
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetListByTid")
                Dim result As New List(Of ClassOCSensorConfig)
                Do While r.Read
                    Dim oc As ClassOCSensorConfig = GetClassFromReader(r)
                    If oc Is Nothing = False Then
                        result.Add(oc)
                    End If
                Loop
                Return result
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ GetListByTid")
        End Try
        Return Nothing
    End Function
#End Region
#Region "增加"
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Insert
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return Insert(sqlconn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Insert")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' sn is left out of the column list, so its value comes from the database; it is not read back
    ''' and t.sn stays unchanged. Text fields are trimmed and their single quotes doubled,
    ''' createDate is formatted by SqlDateText, and sensorType is stored as its Byte value.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Insert
        Try
            With t
                Dim sqlStr As String
                sqlStr = "INSERT INTO OcSensorConfig " _
                    & " (sensorID, terminalID, displayName, installPos, createDate, sensorType) " _
                    & " VALUES(" _
                    & .sensorID _
                    & ",'" & Replace(Trim(.terminalid), "'", "''") & "'" _
                    & " ,'" & Replace(Trim(.displayName), "'", "''") & "'" _
                    & " ,'" & Replace(Trim(.installPos), "'", "''") & "'" _
                    & " ,'" & SqlDateText(.createDate) & "'," & CByte(.sensorType) & ")"
                Return SqlExecuteNonQuery(sqlConn, sqlStr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Insert")
        End Try
        Return -1
    End Function
#End Region
#Region "更新"
    Public Function Update(ByVal dbStr As String, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Update
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return Update(sqlconn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Update")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose sn equals t.sn. createDate is set to the current
    ''' local time instead of t.createDate, so each update restamps the row. A count of zero means
    ''' no row had that sn.
    ''' </summary>
    Public Function Update(ByVal sqlConn As SqlConnection, ByVal t As ClassOCSensorConfig) As Integer Implements InterfaceSqlCommon(Of ClassOCSensorConfig).Update
        Try
            With t
                Dim sqlStr As String
                sqlStr = "UPDATE    OcSensorConfig " _
                    & " SET sensorID =" & .sensorID _
                    & ", terminalID ='" & Replace(Trim(.terminalid), "'", "''") & "'" _
                    & ", displayName ='" & Replace(Trim(.displayName), "'", "''") & "'" _
                    & ", installPos ='" & Replace(Trim(.installPos), "'", "''") & "'" _
                    & ", createDate ='" & SqlDateText(Now) & "'" _
                    & ",sensorType=" & CByte(.sensorType) _
                    & " where sn=" & t.sn
                Return SqlExecuteNonQuery(sqlConn, sqlStr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSensorConfigManager_ Update")
        End Try
        Return -1
    End Function
#End Region
End Class
