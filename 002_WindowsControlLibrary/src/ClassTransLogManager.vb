Imports System.Data.SqlClient
''' <summary>
''' Reads and writes rows of the transLog table on SQL Server, and attaches each loaded record's
''' detail list through a ClassTransLogDetailsManager. Most operations come in pairs. One overload
''' takes a connection string, opens a SqlConnection, calls the overload that takes an open
''' connection, and disposes the connection afterwards, so callers that pass their own connection
''' can share it across several calls. Reads map SqlDataReader rows to ClassTransLog objects, and
''' the list and vehicle lookups then fill logDetails with one further query per record on the same
''' connection. Methods that touch the database catch their exceptions, log them as Critical through
''' My.Application.Log, and return -1 or Nothing instead of throwing.
''' </summary>
Public Class ClassTransLogManager
    Implements InterfaceSqlCommon(Of ClassTransLog)

    #Region "    正常使用字段"
    ''' <summary>
    ''' 正常使用字段
    ''' </summary>
    ''' <remarks></remarks>
    Private transLogDetailsManager As New ClassTransLogDetailsManager()
    #End Region

    #Region "删除"
    #Region "根据流水号删除"
    ''' <summary>
    ''' 根据流水号删除
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="t"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete(ByVal dbStr As String, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Delete
        ' Opens a connection only for this call, and the Using block disposes it even though the
        ' inner Delete returns from inside the block.
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' The inner overload catches its own exceptions and returns -1 on failure, so this
                ' outer catch mainly sees failures while creating or opening the connection.
                Return Delete(sqlConn, t)
            End Using
        Catch ex As Exception
            ' The exception is logged and not rethrown, so a caller learns of the failure only
            ' through the -1 below.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Delete")
        End Try
        ' Reached only after an exception was caught here. -1 is the failure code shared by all
        ' the integer-returning methods of this class.
        Return -1
    End Function
    #End Region

    #Region "根据流水号删除"
    ''' <summary>
    ''' 根据流水号删除
    ''' </summary>
    ''' <param name="sqlConn">数据库连接</param>
    ''' <param name="t">实体类</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete(ByVal sqlConn As SqlConnection, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Delete
        Try
            ' Only t.sn is read. The other properties of the entity play no part in which rows are
            ' deleted.
            Dim sqlStr As String = "delete from transLog where sn=" & t.sn
            ' Returns whatever the shared helper SqlExecuteNonQuery reports for the statement.
            ' This method adds only the -1 after a caught exception.
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Delete")
        End Try
        Return -1
    End Function
    #End Region
    #End Region

    #Region "删除(根据标识删除)"
    #Region "删除(根据标识删除)"
    ''' <summary>
    ''' 删除(根据标识删除)
    ''' </summary>
    ''' <param name="dbStr">数据库连接</param>
    ''' <param name="sn">实体类标识</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteByFlag(ByVal dbStr As String, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).DeleteByFlag
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' Runs the same delete statement as Delete, but takes the key as a bare integer,
                ' so a caller does not need to build a ClassTransLog first.
                Return DeleteBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            ' The log tag names DeleteBySn, so entries from this wrapper and from the inner method
            ' carry the same label.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ DeleteBySn")
        End Try
        Return -1
    End Function
    #End Region

    #Region "根据流水号删除"
    ''' <summary>
    ''' 根据流水号删除
    ''' </summary>
    ''' <param name="sqlConn">数据库连接</param>
    ''' <param name="sn">实体类标识</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).DeleteByFlag
        Try
            Dim sqlStr As String = "delete from transLog where sn=" & sn
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ DeleteBySn")
        End Try
        Return -1
    End Function
    #End Region
    #End Region

    #Region "查询单个实体类"
    #Region "查询单个实体类(通过主键sn查询)"
    ''' <summary>
    ''' 查询单个实体类(通过标识查询)
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="sn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByFlag(ByVal dbStr As String, ByVal sn As Integer) As ClassTransLog Implements InterfaceSqlCommon(Of ClassTransLog).GetClassByFlag
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' The record returned here has no logDetails loaded, because GetClassBySn never
                ' calls GetTransLogDetails, unlike the vehicle-number lookups.
                Return GetClassBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassBySn")
        End Try
        ' Reached only when creating, opening or disposing the connection threw.
        Return Nothing
    End Function
    #End Region

    #Region "查询单个实体类(预留)"
    ''' <summary>
    ''' 查询单个实体类(预留)
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As ClassTransLog Implements InterfaceSqlCommon(Of ClassTransLog).GetClassByFlag
        ' Placeholder that never queries the database and always returns Nothing.
        Return Nothing
    End Function
    #End Region

    #Region "查询单个实体类(通过流水号查询)"
    ''' <summary>
    ''' 查询单个实体类(通过流水号查询)
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="sn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As ClassTransLog Implements InterfaceSqlCommon(Of ClassTransLog).GetClassByFlag
        Try
            Dim sqlStr As String = "select * from transLog where sn=" & sn
            Using r = SqlGetReader(sqlConn, sqlStr, "GetClassBySn")
                ' The Return inside the loop hands back the first row read, and the Using block
                ' still closes the reader on the way out. Any further rows with the same sn are
                ' ignored. An empty result falls through to Nothing.
                While r.Read
                    ' The two-argument mapping is used, so the coordinate columns loadLng,
                    ' loadLat, unloadLng and unloadLat are filled as well.
                    Return GetClassFromReader(r, sqlConn)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassBySn")
        End Try
        ' Nothing means either that no row had this sn or that an exception was logged; the result
        ' alone does not tell the two apart.
        Return Nothing
    End Function
    #End Region

    #Region "查询单个实体类(预留)"
    ''' <summary>
    ''' 查询单个实体类(预留)
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As ClassTransLog Implements InterfaceSqlCommon(Of ClassTransLog).GetClassByFlag
        ' Same placeholder for an open connection: always Nothing.
        Return Nothing
    End Function
    #End Region
    #End Region

    #Region "查询单个实体类"
    #Region "查询单个实体类"
    ''' <summary>
    ''' 查询单个实体类
    ''' </summary>
    ''' <param name="r">包含实体类的reader</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassTransLog
        ' Maps only twelve columns and reads no coordinates, so those four properties keep the
        ' values a new ClassTransLog starts with.
        Try
            Dim result = New ClassTransLog()
            With result
                ' Each value is converted from Object to the property's type. If any indexer
                ' lookup or conversion throws, the catch discards the partly filled object, and
                ' the whole row yields Nothing.
                .createDate = r("createDate")
                .distance = r("distance")
                .loadDate = r("loadDate")
                .loadSite = r("loadSite")
                .materialDensity = r("materialDensity")
                .materialName = r("materialName")
                .sn = r("sn")
                .totalPrice = r("totalPrice")
                .unloadDate = r("unloadDate")
                .unLoadSite = r("unLoadSite")
                .vehicleNo = r("vehicleNo")
                .weight = r("weight")
            End With
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    #End Region

    #Region "查询单个实体类"
    ''' <summary>
    ''' 查询单个实体类
    ''' </summary>
    ''' <param name="r">包含实体类的reader</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassFromReader(ByVal r As SqlDataReader, ByVal sqlConn As SqlConnection) As ClassTransLog
        ' Requires the current row to contain all sixteen columns named below. A missing column
        ' name makes the reader's indexer throw, which turns the row into Nothing.
        Try
            Dim result = New ClassTransLog()
            With result
                .createDate = r("createDate")
                .distance = r("distance")
                .loadDate = r("loadDate")
                .loadSite = r("loadSite")
                .materialDensity = r("materialDensity")
                .materialName = r("materialName")
                .sn = r("sn")
                .totalPrice = r("totalPrice")
                .unloadDate = r("unloadDate")
                .unLoadSite = r("unLoadSite")
                .vehicleNo = r("vehicleNo")
                .weight = r("weight")
                ' These four coordinate columns are the only difference from the one-argument
                ' overload, and Insert and Update write the same four values.
                .loadLng = r("loadLng")
                .loadLat = r("loadLat")
                .unloadLng = r("unloadLng")
                .unloadLat = r("unloadLat")
            End With
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    #End Region
    #End Region

    #Region "查询多个实体类"
    #Region "查询多个实体类(通过主键sn查询)"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As List(Of ClassTransLog) Implements InterfaceSqlCommon(Of ClassTransLog).GetListByFlag
        ' Returns Nothing without querying. Within this class, list lookups go through
        ' GetListByVehicleNo instead.
        Return Nothing
    End Function
    #End Region

    #Region "查询多个实体类(预留)"
    ''' <summary>
    ''' 根据标识查询多个实体类(预留)
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As List(Of ClassTransLog) Implements InterfaceSqlCommon(Of ClassTransLog).GetListByFlag
        ' Placeholder that always returns Nothing.
        Return Nothing
    End Function
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="vehicleNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByVehicleNo(ByVal dbStr As String, ByVal vehicleNo As String) As List(Of ClassTransLog) Implements InterfaceSqlCommon(Of ClassTransLog).GetListByFlag
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' The returned list already carries its logDetails, loaded on this connection
                ' before the Using block disposes it.
                Return GetListByVehicleNo(sqlConn, vehicleNo)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetListByVehicleNo")
        End Try
        Return Nothing
    End Function
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="vehicleNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByVehicleNo(ByVal sqlConn As SqlConnection, ByVal vehicleNo As String) As List(Of ClassTransLog) Implements InterfaceSqlCommon(Of ClassTransLog).GetListByFlag
        Try
            ' Single quotes inside vehicleNo are doubled so the value stays inside the SQL string
            ' literal. Unlike GetClassByVehicleNo, the value is not trimmed here.
            Dim sqlStr As String = "select * from transLog where vehicleNo='" & Replace(vehicleNo, "'", "''") & "'"
            Dim result = New List(Of ClassTransLog)
            Using r = SqlGetReader(sqlConn, sqlStr, "ClassTransLogManager_ GetListByVehicleNo")
                ' A row whose mapping fails comes back as Nothing and is skipped. The list can
                ' therefore be shorter than the number of rows read, and an empty list means that
                ' no row was kept.
                While r.Read
                    Dim tl = GetClassFromReader(r, sqlConn)
                    If tl IsNot Nothing Then
                        result.Add(tl)
                    End If
                End While
            End Using
            ' Details are fetched only after the reader's Using block has closed it, so the next
            ' commands go through a connection with no open reader, which SqlClient needs unless
            ' multiple active result sets are enabled. Each record costs one extra query.
            GetTransLogDetails(result, sqlConn)
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetListByVehicleNo")
        End Try
        ' Nothing here signals a logged exception, while a query with no matches returns an empty
        ' list.
        Return Nothing
    End Function
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="vehicleNoListStr"></param>
    ''' <param name="st"></param>
    ''' <param name="et"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByVehicleNo(ByVal dbStr As String, ByVal vehicleNoListStr As String, ByVal st As DateTime, ByVal et As DateTime) As List(Of ClassTransLog)
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' Same connection-per-call wrapper. Nothing is returned only when the connection
                ' itself failed.
                Return GetListByVehicleNo(sqlConn, vehicleNoListStr, st, et)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetListByVehicleNo")
        End Try
        Return Nothing
    End Function
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="vehicleNoListStr"></param>
    ''' <param name="st"></param>
    ''' <param name="et"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByVehicleNo(ByVal sqlConn As SqlConnection, ByVal vehicleNoListStr As String, ByVal st As DateTime, ByVal et As DateTime) As List(Of ClassTransLog)
        Try
            Dim sqlStr As String
            ' GetSQLStatementsSplitWithComma turns the comma-separated vehicle numbers into text
            ' that is placed inside an IN (...) list. When it yields an empty string, no vehicle
            ' filter is added, and every vehicle in the date range is returned.
            Dim vehicleNoInList = GetSQLStatementsSplitWithComma(vehicleNoListStr)
            ' st and et are both inclusive bounds, and they apply to loadDate only. unloadDate is
            ' not checked, so a trip loaded inside the range but unloaded after et is still
            ' returned.
            sqlStr = "select * from transLog where " &
                            "loadDate>='" & SqlDateText(st) & "' and loadDate<='" & SqlDateText(et) & "' "
            If vehicleNoInList.Length > 0 Then
                sqlStr += " and vehicleNo in (" & vehicleNoInList & ") "
            End If
            ' Sorting by vehicleNo and then loadDate groups each vehicle's trips together in
            ' loading order. The list keeps that order because rows are appended as they are read
            ' and skipped rows leave no gap.
            sqlStr += " order by vehicleNo,loadDate asc "
            Dim result = New List(Of ClassTransLog)
            Using r = SqlGetReader(sqlConn, sqlStr, "ClassTransLogManager_ GetListByVehicleNo")
                While r.Read
                    Dim tl = GetClassFromReader(r, sqlConn)
                    If tl IsNot Nothing Then
                        result.Add(tl)
                    End If
                End While
            End Using
            GetTransLogDetails(result, sqlConn)
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetListByVehicleNo")
        End Try
        Return Nothing
    End Function
    #End Region
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="vehicleNo"></param>
    ''' <param name="loadDate"></param>
    ''' <param name="unloadDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByVehicleNo(ByVal dbStr As String, ByVal vehicleNo As String, ByVal loadDate As DateTime, ByVal unloadDate As DateTime) As ClassTransLog
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' Passes on the single record found, or Nothing; the returned record already has
                ' its details attached.
                Return GetClassByVehicleNo(sqlConn, vehicleNo, loadDate, unloadDate)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassByVehicleNo")
        End Try
        Return Nothing
    End Function
    #End Region

    #Region "通过车辆牌号查询多个实体类"
    ''' <summary>
    ''' 根据标识查询多个实体类
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="vehicleNo"></param>
    ''' <param name="loadDate"></param>
    ''' <param name="unloadDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClassByVehicleNo(ByVal sqlConn As SqlConnection, ByVal vehicleNo As String, ByVal loadDate As DateTime, ByVal unloadDate As DateTime) As ClassTransLog
        Try
            ' All three conditions must match: vehicleNo after trimming and quote doubling, and
            ' both dates as rendered by SqlDateText. Stored dates therefore have to equal the
            ' caller's values to whatever precision that text keeps.
            Dim sqlStr As String = "select * from transLog where vehicleNo='" & Replace(Trim(vehicleNo), "'", "''") & "' and loadDate='" & SqlDateText(loadDate) & "' and unloadDate='" & SqlDateText(unloadDate) & "'"
            Dim result As ClassTransLog = Nothing
            Using r = SqlGetReader(sqlConn, sqlStr, "ClassTransLogManager_ GetClassByVehicleNo")
                ' If several rows match, each one overwrites result, so the last row read wins. If
                ' that last row fails to map, result becomes Nothing even when an earlier row
                ' mapped. No match leaves Nothing.
                While r.Read
                    result = GetClassFromReader(r, sqlConn)
                End While
            End Using
            ' Details are loaded through the single-record overload, only when a row was found and
            ' only after the reader is closed.
            If result IsNot Nothing Then
                GetTransLogDetails(result, sqlConn)
            End If
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ GetClassByVehicleNo")
        End Try
        Return Nothing
    End Function
    #End Region

    #Region "获取运输单列表详单信息"
    ''' <summary>
    ''' 获取运输单列表详单信息
    ''' </summary>
    ''' <param name="tlList"></param>
    ''' <param name="sqlConn"></param>
    ''' <remarks></remarks>
    Private Sub GetTransLogDetails(ByVal tlList As List(Of ClassTransLog), ByVal sqlConn As SqlConnection)
        ' A Nothing list is ignored. Otherwise each record's logDetails is replaced by a fresh
        ' query keyed on its sn, with one round trip per record, all on the caller's open
        ' connection.
        If tlList IsNot Nothing Then
            For Each tl In tlList
                ' The result of GetListByTransLogIndex is stored as it comes, so any earlier
                ' contents of logDetails are discarded.
                tl.logDetails = transLogDetailsManager.GetListByTransLogIndex(sqlConn, tl.sn)
            Next
        End If
    End Sub
    ''' <summary>
    ''' 获取运输单列表详单信息
    ''' </summary>
    ''' <param name="tl"></param>
    ''' <param name="sqlConn"></param>
    ''' <remarks></remarks>
    Private Sub GetTransLogDetails(ByVal tl As ClassTransLog, ByVal sqlConn As SqlConnection)
        ' Same per-record load for a single entry; a Nothing entry is skipped.
        If tl IsNot Nothing Then
            tl.logDetails = transLogDetailsManager.GetListByTransLogIndex(sqlConn, tl.sn)
        End If
    End Sub
    #End Region

    #Region "添加传入实体类"
    #Region "添加传入实体类"
    ''' <summary>
    ''' 添加传入实体类
    ''' </summary>
    ''' <param name="dbStr">数据库连接字符串</param>
    ''' <param name="t">用于添加的实体</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Insert
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                ' Passes on the id from the inner Insert, or gives -1 when the connection could
                ' not be opened.
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Insert")
        End Try
        Return -1
    End Function
    #End Region

    #Region "添加传入实体类"
    ''' <summary>
    ''' 添加传入实体类
    ''' </summary>
    ''' <param name="sqlConn">数据库连接</param>
    ''' <param name="t">用于添加的实体</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Insert
        Try
            With t
                Using sqlCmd = New SqlCommand()
                    sqlCmd.Connection = sqlConn
                    With sqlCmd
                        .CommandType = CommandType.StoredProcedure
                        ' The insert runs through the stored procedure transLogInsert with every
                        ' value sent as a parameter. AddWithValue infers each parameter's SQL type
                        ' from the property value.
                        .CommandText = "transLogInsert"
                        ' sn is not passed. The row's id comes back from the procedure through
                        ' @identity instead.
                        .Parameters.AddWithValue("@createDate", t.createDate)
                        .Parameters.AddWithValue("@distance", t.distance)
                        .Parameters.AddWithValue("@loadDate", t.loadDate)
                        ' Text fields are trimmed before they are stored, and Update trims them
                        ' the same way, so values written through this class carry no leading or
                        ' trailing spaces.
                        .Parameters.AddWithValue("@loadSite", Trim(t.loadSite))
                        .Parameters.AddWithValue("@materialDensity", t.materialDensity)
                        .Parameters.AddWithValue("@materialName", Trim(t.materialName))
                        .Parameters.AddWithValue("@totalPrice", t.totalPrice)
                        .Parameters.AddWithValue("@unloadDate", t.unloadDate)
                        .Parameters.AddWithValue("@unLoadSite", Trim(t.unLoadSite))
                        .Parameters.AddWithValue("@vehicleNo", Trim(t.vehicleNo))
                        .Parameters.AddWithValue("@weight", t.weight)
                        .Parameters.AddWithValue("@loadLng", t.loadLng)
                        .Parameters.AddWithValue("@loadLat", t.loadLat)
                        .Parameters.AddWithValue("@unloadLng", t.unloadLng)
                        .Parameters.AddWithValue("@unloadLat", t.unloadLat)
                        .Parameters.Add("@identity", SqlDbType.Int)
                        ' A ReturnValue direction makes @identity receive the integer that the
                        ' procedure returns with its RETURN statement, not a result-set column.
                        .Parameters("@identity").Direction = ParameterDirection.ReturnValue
                        .ExecuteNonQuery()
                        Dim insertedID As Integer
                        ' The value is read only after ExecuteNonQuery, because a return-value
                        ' parameter is filled once the command has run. t.sn is left unchanged, so
                        ' the new id exists only in this return value. If the read or conversion
                        ' throws, the catch returns -1.
                        insertedID = CType(.Parameters("@identity").Value, Integer)
                        Return insertedID
                    End With
                End Using
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Insert")
        End Try
        Return -1
    End Function
    #End Region
    #End Region

    #Region "更新传入实体类"
    ''' <summary>
    ''' 更新传入实体类
    ''' </summary>
    ''' <param name="dbStr">数据库连接字符串</param>
    ''' <param name="t">用于更新的实体</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update(ByVal dbStr As String, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Update
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Update")
        End Try
        Return -1
    End Function
    #End Region

    #Region "更新传入实体类"
    ''' <summary>
    ''' 更新传入实体类
    ''' </summary>
    ''' <param name="sqlConn">数据库连接</param>
    ''' <param name="t">用于更新的实体</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update(ByVal sqlConn As SqlConnection, ByVal t As ClassTransLog) As Integer Implements InterfaceSqlCommon(Of ClassTransLog).Update
        Try
            With t
                ' Rewrites every column except sn from the entity, so any property the caller left
                ' unset overwrites the stored value, while sn only selects the row. Text values
                ' are trimmed and have single quotes doubled, numbers are appended through Visual
                ' Basic's string conversion, and dates are appended through SqlDateText.
                Dim sqlStr As String = "UPDATE    transLog  " &
                            "SET  vehicleNo ='" & Replace(Trim(.vehicleNo), "'", "''") & "', " &
                            "loadSite ='" & Replace(Trim(.loadSite), "'", "''") & "', " &
                            "loadDate ='" & SqlDateText(.loadDate) & "', " &
                            "unLoadSite ='" & Replace(Trim(.unLoadSite), "'", "''") & "', " &
                            "unloadDate ='" & SqlDateText(.unloadDate) & "', " &
                            "materialName ='" & Replace(Trim(.materialName), "'", "''") & "', " &
                            "distance =" & .distance & ", " &
                            "weight =" & .weight & ", " &
                            "materialDensity =" & .materialDensity & ", " &
                            "totalPrice =" & .totalPrice & ", " &
                            "createDate ='" & SqlDateText(.createDate) & "', " &
                            "loadLng=" & .loadLng & " , " &
                            "loadLat=" & .loadLat & " , " &
                            "unloadLng=" & .unloadLng & " , " &
                            "unloadLat=" & .unloadLat & " " &
                            "where sn=" & .sn
                ' Unlike Insert, the update is sent as inline SQL through the shared
                ' SqlExecuteNonQuery helper, and its result is returned as is; -1 comes only from
                ' the catch.
                Return SqlExecuteNonQuery(sqlConn, sqlStr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransLogManager_ Update")
        End Try
        Return -1
    End Function
    #End Region
End Class
