Imports WindowsControlLibrary.Mapx

''' <summary>
''' Reads GPS position records from the live planetdata table and from period tables whose names
''' GetTableName builds, and turns each row into a ClassSendMsg through GetPlanetDataFromReader.
''' Most queries come in pairs. The overload that takes a connection string opens and disposes its
''' own SqlConnection and delegates to the overload that takes an open SqlConnection, which does the
''' work. Most failures are written to My.Application.Log and reach the caller as Nothing rather
''' than as an exception.
''' </summary>
Public Class ClassPlanetDataManager

#Region "统计所有车辆gps表最近一月内数据条数，按照中心"

    ''' <summary>
    ''' Connection-string overload: the Using block closes the connection even though the inner call
    ''' returns from inside it. An exception from opening the connection is logged here, and the
    ''' caller gets Nothing.
    ''' </summary>
    Public Function GetAllVehiclesPlanetdataCountInByCentersn(ByVal dbstr As String, month As Integer, userName As String, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbstr)
                sqlConn.Open()
                ' The inner overload catches its own exceptions and returns Nothing, so the result
                ' is passed through as it is.
                Return GetAllVehiclesPlanetdataCountInByCentersn(sqlConn, month, userName, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllVehiclesPlanetdataCountInByCentersn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按照userName登录可查看到的车辆分组统计车辆在gps表最近一月里记录数
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="month">最近月数 1，2，3</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllVehiclesPlanetdataCountInByCentersn(ByVal sqlConn As SqlClient.SqlConnection, month As Integer, userName As String, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Counts GPS records per vehicle in a single table. Only vehicles whose _Grouping center
        ' equals the center of the named user in UserInfo are counted. Vehicles with no rows in
        ' that table do not appear, because the joins start from the GPS table.
        Try
            '#001在共享模式下，这个函数可能不能完全统计，因为只统计了上个月和本月，此month参数为嵌入值=1 或2，暂没有细节处理
            Dim tableName As String
            Dim myAns As New List(Of ClassSendMsg)
            ' month moves the reference date back month-1 months: month=1 keeps Now, and month=2
            ' gives the same day one month earlier. That date alone picks the table, so only that
            ' one period is counted.
            Dim daysInMonth As Date = Now.AddMonths(1 - month)
            tableName = GetTableName(daysInMonth, EnumTableName.planetdata, tableStoreType)
            ' Doubling single quotes keeps the name inside the quoted SQL literal; for example
            ' ab'c is sent as ab''c.
            userName = Replace(userName, "'", "''")
            Dim sqlstr As String
            ' GROUP BY on VehicleNO, SimNO and TerminalID makes COUNT the number of GPS rows for
            ' each visible vehicle.
            sqlstr = "SELECT    Vehicle.VehicleNO,vehicle.TerminalID, Vehicle.SimNO,COUNT(vehicle.vehicleno) as planetdataCount " & _
                " FROM  " & tableName & _
                " INNER JOIN  _Grouping ON " & tableName & ".VehicleSN = _Grouping.VehicleSN INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN  UserInfo ON _Grouping.CenterSN = UserInfo.Centersn " & _
                " WHERE     (UserInfo.UserName = '" & userName & "')" & _
                " group by vehicle.VehicleNO,vehicle.SimNO, vehicle.TerminalID "
            Dim ans As New List(Of ClassSendMsg)
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetAllVehiclesPlanetdataCountInByCentersn")
                With dbReader
                    Do While .Read
                        Dim m As New ClassSendMsg
                        ' Result columns are packed into ClassSendMsg fields that have other
                        ' names. SimNO goes into MySendInfoSeq and the row count goes into
                        ' VehicleSN, so callers must read the count from VehicleSN.
                        m.Vno = .Item("VehicleNO")
                        m.MyTerminalID = .Item("TerminalID")
                        m.MySendInfoSeq = .Item("SimNO")
                        m.VehicleSN = .Item("planetdataCount")
                        ans.Add(m)
                    Loop
                End With
            End Using
            myAns.AddRange(ans)
            Return myAns
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllVehiclesPlanetdataCountInByCentersn")
        End Try
        Return Nothing
    End Function
#End Region
   
#Region "统计指定中心登录下查询所有车辆GPS数据"

    ''' <summary>
    ''' 指定中心登录下，统计所有车辆在指定时间内的所有gps数据
    ''' </summary>
    ''' <param name="dbstr"></param>
    ''' <param name="st"></param>
    ''' <param name="et"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllVehiclesPlanetdataInByCentersn(ByVal dbstr As String, ByVal st As Date, ByVal et As Date, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Connection-string overload for the time-range query. The connection lives only for this
        ' call, and an exception from opening it is logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbstr)
                sqlConn.Open()
                Return GetAllVehiclesPlanetdataInByCentersn(sqlConn, st, et, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllVehiclesPlanetdataInByCentersn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 指定中心登录下，统计所有车辆在指定时间内的所有gps数据
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="st"></param>
    ''' <param name="et"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllVehiclesPlanetdataInByCentersn(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' GetMonthStr splits st..et into DateInMonth periods, and each period is queried against
        ' its own table. The SQL filters by time only. The inner joins to _Grouping and GroupInfo
        ' add GroupName and drop GPS rows whose VehicleSN has no group. A vehicle listed in
        ' several groups yields one row per group.
        Try
            Dim monthSt As New List(Of DateInMonth)
            Call GetMonthStr(st, et, monthSt, tableStoreType)
            Dim ans As New List(Of ClassSendMsg)
            Dim tableName As String
            For Each dm As DateInMonth In monthSt
                Dim myAns As New List(Of ClassSendMsg)
                ' Rows between StartDate and EndDate are looked for only in the table that
                ' GetTableName picks from the period's StartDate. Both time bounds are strict, so
                ' records stamped exactly at a boundary are left out.
                tableName = GetTableName(dm.StartDate, EnumTableName.planetdata, tableStoreType)
                Dim sqlstr As String
                sqlstr = "SELECT " & tableName & ".*,  GroupInfo.GroupName,  " & _
                    " Vehicle.TerminalID, Vehicle.VehicleNO " & _
                    " FROM  " & tableName & _
                    " INNER JOIN  _Grouping ON " & tableName & ".VehicleSN = _Grouping.VehicleSN INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID " & _
                    " where " & tableName & ".systemtime>'" & SqlDateText(dm.StartDate) & "' and " & tableName & ".systemtime<'" & SqlDateText(dm.EndDate) & "'"

                Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetAllVehiclesPlanetdataInByCentersn")
                    With dbReader
                        Do While .Read
                            ' TerminalID comes from the joined Vehicle row and becomes
                            ' MyTerminalID. isContainsVno can be True because the SELECT includes
                            ' Vehicle.VehicleNO. Rows that fail to map come back as Nothing and
                            ' are skipped.
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, False, False)
                            If Not (m Is Nothing) Then
                                myAns.Add(m)
                            End If
                        Loop
                    End With
                End Using
                ' All periods share one Try, so a failed query in any period sends control to the
                ' Catch and the whole call returns Nothing instead of partial results.
                ans.AddRange(myAns)
            Next
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllVehiclesPlanetdataInByCentersn")
        End Try
        Return Nothing
    End Function


#End Region

#Region "指定经纬度+距离范围,从最新GPS表查询车辆列表"

    ''' <summary>
    ''' 指定经纬度+距离范围,从最新GPS表查询车辆列表
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="lng"></param>
    ''' <param name="lat"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearbySMlist(ByVal dbStr As String, ByVal lng As Double, ByVal lat As Double, ByVal distance As Double) As List(Of ClassSendMsg)
        ' Opens a connection for the box search and delegates. An exception from opening it is
        ' logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetNearbySMlist(sqlConn, lng, lat, distance)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNearbySMlist")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 指定经纬度+距离范围,从最新GPS表查询车辆列表
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="lng"></param>
    ''' <param name="lat"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearbySMlist(ByVal sqlConn As SqlClient.SqlConnection, ByVal lng As Double, ByVal lat As Double, ByVal distance As Double) As List(Of ClassSendMsg)
        ' Finds vehicles in the live planetdata table whose last stored position lies strictly
        ' inside the box that GetDegreeCoordinates builds around (lng, lat) for distance. Only
        ' rows with IsNavigation=1 are kept.
        Try
            Dim sqlstr As String
            Dim corners() As MMapPoint = GetDegreeCoordinates(lng, lat, distance, 4)
            ' The search needs exactly four corners. With any other count the If is skipped and
            ' the method returns Nothing, not an empty list.
            If corners.Length = 4 Then
                Dim st As MMapPoint = corners(0)
                Dim et As MMapPoint = corners(2)
                ' The bounds assume corner 0 holds the smaller longitude and the larger latitude,
                ' and corner 2 the larger longitude and the smaller latitude. For example, corner
                ' 0 at (113.0, 23.1) and corner 2 at (113.2, 22.9) give longitude strictly between
                ' 113.0 and 113.2 and latitude strictly between 22.9 and 23.1.
                sqlstr = "SELECT     PlanetData.*, Vehicle.VehicleNO " & _
                " FROM         PlanetData INNER JOIN  Vehicle ON PlanetData.VehicleSN = Vehicle.VehicleSN " & _
                " where PlanetData.IsNavigation=1 and " & _
                " planetdata.Longitude>" & st.X & " and planetdata.Longitude<" & et.X & " and planetdata.Latitude>" & _
                et.Y & " and planetdata.Latitude< " & st.Y

                Dim ans As New List(Of ClassSendMsg)
                Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetNearbySMlist")
                    With dbReader
                        Do While .Read
                            ' An empty terminal id is passed because this SELECT has no TerminalID
                            ' column. VehicleNO is selected, so Vno and MySendInfoSeq are filled.
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, "", True, False, False)
                            If Not (m Is Nothing) Then
                                ans.Add(m)
                            End If
                        Loop
                    End With
                End Using
                Return ans
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNearbySMlist")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 指定经纬度+距离范围,从最新GPS表查询车辆列表
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="lng"></param>
    ''' <param name="lat"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearbySMlistForNetCall(ByVal dbStr As String, ByVal lng As Double, ByVal lat As Double, ByVal distance As Double, isEnableValide As Boolean) As List(Of ClassSendMsg)
        ' Opens a connection for the taxi-call box search and delegates. An exception from opening
        ' it is logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetNearbySMlistForNetCall(sqlConn, lng, lat, distance, isEnableValide)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNearbySMlistForNetCall")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 指定经纬度+距离范围,从最新GPS表查询车辆列表
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="lng"></param>
    ''' <param name="lat"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearbySMlistForNetCall(ByVal sqlConn As SqlClient.SqlConnection, ByVal lng As Double, ByVal lat As Double, ByVal distance As Double, isEnableValide As Boolean) As List(Of ClassSendMsg)
        ' The same box search, narrowed to vehicles whose TerminalID equals a
        ' taxiCallUserinfo.phone with userType = 1. A vehicle matching several such rows appears
        ' once per row.
        Try
            Dim sqlstr As String
            Dim corners() As MMapPoint = GetDegreeCoordinates(lng, lat, distance, 4)
            If corners.Length = 4 Then
                Dim st As MMapPoint = corners(0)
                Dim et As MMapPoint = corners(2)
                sqlstr = "SELECT     PlanetData.*, Vehicle.VehicleNO " & _
                " FROM         PlanetData INNER JOIN  Vehicle ON PlanetData.VehicleSN = Vehicle.VehicleSN " & _
                " INNER JOIN  taxiCallUserinfo ON Vehicle.TerminalID = taxiCallUserinfo.phone " & _
                " where taxiCallUserinfo.userType = 1 and " & _
                " planetdata.Longitude>" & st.X & " and planetdata.Longitude<" & et.X & " and planetdata.Latitude>" & _
                et.Y & " and planetdata.Latitude< " & st.Y
                ' The navigation filter is optional here. With isEnableValide False, rows inside
                ' the box are returned whatever their IsNavigation value.
                If isEnableValide Then
                    sqlstr = sqlstr & " and  PlanetData.IsNavigation=1  "
                End If

                Dim ans As New List(Of ClassSendMsg)
                Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetNearbySMlistForNetCall")
                    With dbReader
                        Do While .Read
                            ' No TerminalID is selected, so the terminal id is left empty. Vehicle
                            ' numbers come from the joined Vehicle.VehicleNO.
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, "", True, False, False)
                            If Not (m Is Nothing) Then
                                ans.Add(m)
                            End If
                        Loop
                    End With
                End Using
                Return ans
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNearbySMlistForNetCall")
        End Try
        Return Nothing
    End Function

#End Region

#Region "统计acc状态改变的列表"

    ''' <summary>
    ''' 统计acc状态改变的列表
    ''' </summary>
    ''' <param name="smList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAccChangeList(ByVal smList As List(Of ClassSendMsg)) As List(Of ClassSendMsg)
        ' Collapses a track into ACC segments. Each returned item is the first record of a run
        ' with one IsPowerOn value, and its LastAccStateTime is set to the run's length in
        ' seconds. A null list gives Nothing.
        If smList Is Nothing Then
            Return Nothing
        End If
        ' Zero or one record is returned as it is, unsorted and without LastAccStateTime being
        ' set.
        If smList.Count <= 1 Then
            Return smList
        End If
        ' The sort is done in place, so the caller's list is reordered by MyRecDate. The returned
        ' items are the same objects and now carry the updated LastAccStateTime.
        smList.Sort(Function(x As ClassSendMsg, y As ClassSendMsg) Date.Compare(x.MyRecDate, y.MyRecDate))
        If smList.Count > 0 Then
            Dim ans As New List(Of ClassSendMsg)

            Dim i As Integer = 1
            ' sm is the first record of the run being measured, and i scans forward from the
            ' second record.
            Dim sm As ClassSendMsg = smList(0)
            Do While i < smList.Count
                ' The last record always closes the current run, measured up to its own timestamp.
                ' A power change on that last record does not start a new segment. Trace: on at 0
                ' s, on at 10 s, off at 20 s, off at 30 s gives two items, the 0 s record with 20
                ' seconds and the 20 s record with 10 seconds.
                If (i = smList.Count - 1) And (i > 0) Then
                    sm.LastAccStateTime = DateDiff(DateInterval.Second, sm.MyRecDate, smList(i).MyRecDate)
                    ans.Add(sm)
                Else
                    ' A change of IsPowerOn ends the run at the changing record's time and starts
                    ' the next run at that record.
                    If smList(i).IsPowerOn <> sm.IsPowerOn Then
                        sm.LastAccStateTime = DateDiff(DateInterval.Second, sm.MyRecDate, smList(i).MyRecDate)
                        ans.Add(sm)
                        sm = smList(i)
                    End If
                End If
                i = i + 1
            Loop
            Return ans
        End If
        Return Nothing
    End Function

#End Region

#Region "统计中心下所有离线车辆"

    ''' <summary>
    ''' 统计中心下所有离线车辆
    ''' </summary>
    ''' <param name="csn"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOfflineVehicleReportByCentersn(ByVal csn As Integer, ByVal dbStr As String) As List(Of ClassVehicleInfo)
        ' Opens a connection for the offline report and delegates. An exception from opening it is
        ' logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOfflineVehicleReportByCentersn(csn, sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOfflineVehicleReportByCentersn")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 统计中心下所有离线车辆
    ''' </summary>
    ''' <param name="csn"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOfflineVehicleReportByCentersn(ByVal csn As Integer, ByVal sqlConn As SqlClient.SqlConnection) As List(Of ClassVehicleInfo)
        ' Runs the stored procedure GetOfflineVehicleReportByCentersn with the center bound as
        ' @centersn. Each row is mapped with ClassVehicleInfoManager.GetVehicleInfoFromReader, and
        ' rows it returns Nothing for are skipped.
        Try
            Using sqlComm As New SqlClient.SqlCommand("GetOfflineVehicleReportByCentersn", sqlConn)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@centersn", csn)
                    Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                        Dim ans As New List(Of ClassVehicleInfo)
                        Do While dbReader.Read
                            Dim v As ClassVehicleInfo = ClassVehicleInfoManager.GetVehicleInfoFromReader(dbReader, False)
                            If Not (v Is Nothing) Then
                                ans.Add(v)
                            End If
                        Loop
                        Return ans
                    End Using
                End With
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOfflineVehicleReportByCentersn")
        End Try
        Return Nothing
    End Function


#End Region

#Region "统计中心下所有在线车辆"

    ''' <summary>
    ''' 统计中心下所有在线车辆
    ''' </summary>
    ''' <param name="csn"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOnlineVehicleReportByCentersn(ByVal csn As Integer, ByVal dbStr As String) As List(Of ClassSendMsg)
        ' Opens a connection for the online report and delegates. Failures are logged under the
        ' tag GetOnlineVehicleListByCentersn, which is not this method's name.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOnlineVehicleReportByCentersn(csn, sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOnlineVehicleListByCentersn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 统计中心下所有在线车辆
    ''' </summary>
    ''' <param name="csn"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOnlineVehicleReportByCentersn(ByVal csn As Integer, ByVal sqlConn As SqlClient.SqlConnection) As List(Of ClassSendMsg)
        ' Runs the stored procedure GetOnlineVehicleReportByCentersn with @centersn bound as a
        ' parameter. Rows are mapped as GPS records, and each one gets its terminal and vehicle
        ' number afterwards.
        Try
            Using sqlComm As New SqlClient.SqlCommand("GetOnlineVehicleReportByCentersn", sqlConn)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@centersn", csn)
                    Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                        Dim ans As New List(Of ClassSendMsg)
                        Do While dbReader.Read
                            ' isContainsVno is False, so the mapper does not read vehicleno. Vno
                            ' is filled from the reader just below, but MySendInfoSeq is not.
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, "", False, False, False)
                            If Not m Is Nothing Then
                                With m
                                    ' terminalID and vehicleNo are read directly, so the
                                    ' procedure's result must include both columns. A missing one
                                    ' throws and the whole call returns Nothing.
                                    .MyTerminalID = dbReader.Item("terminalID")
                                    .Vno = dbReader.Item("vehicleNo")
                                End With
                                ans.Add(m)
                            End If
                        Loop
                        Return ans
                    End Using
                End With
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOnlineVehicleListByCentersn")
        End Try
        Return Nothing
    End Function

#End Region

#Region "按车辆gps_delphi"

    ''' <summary>
    ''' 按指定时间段查询指定车辆GPS数据
    ''' </summary>
    ''' <param name="vsn"></param>
    ''' <param name="dbStr"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataByVehicleSn(ByVal vsn As Integer, ByVal dbStr As String, ByVal startDate As Date, ByVal endDate As Date, Optional ByRef err As String = "", Optional ByVal downZero As Boolean = False, Optional ByVal isReal As Boolean = False, Optional ByVal isContainsInvalid As Boolean = True, Optional ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType = ModulePublicFunction.EnumTableStoreType.byMonth) As List(Of ClassSendMsg)
        ' By default the optional flags drop zero-speed points, report raw rather than corrected
        ' positions, keep invalid fixes and use monthly tables. Besides being logged, exception
        ' messages are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetPlanetDataByVehicleSn(vsn, sqlConn, startDate, endDate, err, downZero, isReal, isContainsInvalid, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByVehicleSn")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按指定时间段查询指定车辆GPS数据
    ''' </summary>
    ''' <param name="vsn"></param>
    ''' <param name="myConn"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataByVehicleSn(ByVal vsn As Integer, ByVal myConn As SqlClient.SqlConnection, ByVal startDate As Date, ByVal endDate As Date, ByRef err As String, ByVal downZero As Boolean, ByVal isReal As Boolean, ByVal isContainsInvalid As Boolean, ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Splits startDate..endDate into periods with GetMonthStr, queries each one through the
        ' private overload and concatenates the results in period order. A failing period returns
        ' Nothing there and is skipped, so the result can be partial rather than Nothing.
        Try
            Dim monthSt As New List(Of DateInMonth)
            Call GetMonthStr(startDate, endDate, monthSt, tableStoreType)
            Dim ans As New List(Of ClassSendMsg)
            For Each dm As DateInMonth In monthSt
                ' isReal becomes the private overload's isCorrect. That flag makes the mapper
                ' report BigLongitude/BigLatitude as the position.
                Dim myAns As List(Of ClassSendMsg) = GetPlanetDataByVehicleSn(vsn, myConn, dm, downZero, isReal, isContainsInvalid, tableStoreType)
                If Not (myAns Is Nothing) Then
                    ans.AddRange(myAns)
                End If
            Next
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByVehicleSn")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按指定时间段查询指定车辆GPS数据
    ''' </summary>
    ''' <param name="vsn" >车牌</param>
    ''' <param name="dbConn"></param>
    ''' <param name="dm"></param>
    ''' <param name="downZero">false=速度为0的点不读取</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPlanetDataByVehicleSn(ByVal vsn As Integer, ByVal dbConn As SqlClient.SqlConnection, ByVal dm As DateInMonth, ByVal downZero As Boolean, ByVal isCorrect As Boolean, ByVal isContainsInvalid As Boolean, ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Builds and runs one query for one storage period and one vehicle. The vsn integer is
        ' written into the SQL as a number. Results are ordered by PlanetTime ascending, so the
        ' track comes back in time order.
        Try
            Dim tableName As String
            Dim mySqlStr As String
            tableName = GetTableName(dm.StartDate, EnumTableName.planetdata, tableStoreType)
            ' The default query keeps only rows with speed<>0. Both time bounds are strict, with
            ' start and end excluded.
            mySqlStr = "SELECT " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  " & tableName & _
            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
            " WHERE     (" & tableName & ".VehicleSN = " & vsn & ") and ((" & tableName & ".systemtime> '" & SqlDateText(dm.StartDate) & "' and " & tableName & ".systemtime<'" & SqlDateText(dm.EndDate) & "')) and " & tableName & ".speed<>0 "
            ' downZero replaces the whole query with the same text minus the speed filter, so
            ' stopped points are included.
            If downZero Then
                mySqlStr = "SELECT " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
               " FROM  " & tableName & _
               " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
               " WHERE     (" & tableName & ".VehicleSN = " & vsn & ") and ((" & tableName & ".systemtime> '" & SqlDateText(dm.StartDate) & "' and " & tableName & ".systemtime<'" & SqlDateText(dm.EndDate) & "'))  "
            End If
            ' Appended after either form of the query, so excluding invalid fixes (IsNavigation =
            ' 0) works with or without the speed filter.
            If Not isContainsInvalid Then
                mySqlStr = mySqlStr & " and " & tableName & ".IsNavigation <> 0 "
            End If
            mySqlStr = mySqlStr & " order by PlanetTime asc  "

            Dim ans As New List(Of ClassSendMsg)
            ' Every lowercase "systemtime" in the text becomes PlanetTime, so the bounds actually
            ' apply to PlanetTime. The rewrite must come after all clauses are in place, and
            ' because Replace is case-sensitive, a "SystemTime" spelling would stay unchanged.
            mySqlStr = mySqlStr.Replace("systemtime", "PlanetTime")
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(dbConn, mySqlStr, "GetPlanetDataByVehiclesn")
                Do While dbReader.Read
                    ' TerminalID and VehicleNO are both selected, so the terminal id and vehicle
                    ' number are filled. SimNO is not selected, and the optional flag stays False.
                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                    If Not (m Is Nothing) Then
                        ans.Add(m)
                    End If
                Loop
            End Using
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByVehiclesn1")
        End Try
        Return Nothing
    End Function

#End Region

#Region "按车辆列表获取gps数据"

    ''' <summary>
    ''' 按指定时间段查询车辆列表GPS数据
    ''' </summary>
    ''' <param name="tidList">终端id列表，逗号分隔</param>
    ''' <param name="dbStr"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataByTidList(tidList As String, dbStr As String, ByVal startDate As Date, ByVal endDate As Date, ByRef err As String, ByVal downZero As Boolean, ByVal isReal As Boolean, ByVal isContainsInvalid As Boolean, ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Opens a connection for the terminal-list query and delegates. Messages of exceptions
        ' thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetPlanetDataByTidList(tidList, sqlConn, startDate, endDate, err, downZero, isReal, isContainsInvalid, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByTidList")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按指定时间段查询车辆列表GPS数据
    ''' </summary>
    ''' <param name="tidList">终端id列表，逗号分隔</param>
    ''' <param name="myConn"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataByTidList(tidList As String, myConn As SqlClient.SqlConnection, ByVal startDate As Date, ByVal endDate As Date, ByRef err As String, ByVal downZero As Boolean, ByVal isReal As Boolean, ByVal isContainsInvalid As Boolean, ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Same period splitting as the vehicle version: each DateInMonth is queried separately,
        ' and periods that fail are skipped rather than failing the whole call.
        Try
            Dim monthSt As New List(Of DateInMonth)
            Call GetMonthStr(startDate, endDate, monthSt, tableStoreType)
            Dim ans As New List(Of ClassSendMsg)
            For Each dm As DateInMonth In monthSt
                Dim myAns As List(Of ClassSendMsg) = GetPlanetDataByTidList(tidList, myConn, dm, downZero, isReal, isContainsInvalid, tableStoreType)
                If Not (myAns Is Nothing) Then
                    ans.AddRange(myAns)
                End If
            Next
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByTidList")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按指定时间段查询车辆列表GPS数据
    ''' </summary>
    ''' <param name="tidList">终端id列表，逗号分隔</param>
    ''' <param name="dbConn"></param>
    ''' <param name="dm"></param>
    ''' <param name="downZero">false=速度为0的点不读取</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPlanetDataByTidList(tidList As String, dbConn As SqlClient.SqlConnection, ByVal dm As DateInMonth, ByVal downZero As Boolean, ByVal isCorrect As Boolean, ByVal isContainsInvalid As Boolean, ByVal tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Builds and runs one period's query for a comma-separated list of terminal ids, with the
        ' same speed, validity and PlanetTime rules as the single-vehicle version.
        Try
            Dim tableName As String
            tableName = GetTableName(dm.StartDate, EnumTableName.planetdata, tableStoreType)
            Dim mySqlStr As String
            mySqlStr = "SELECT " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  " & tableName & _
            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN " & _
            " WHERE     ((" & tableName & ".systemtime> '" & SqlDateText(dm.StartDate) & "' and " & tableName & ".systemtime<'" & SqlDateText(dm.EndDate) & "') ) and " & tableName & ".speed<>0 "
            If downZero Then
                mySqlStr = "SELECT " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
               " FROM  " & tableName & _
               " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
               " WHERE  ((" & tableName & ".systemtime> '" & SqlDateText(dm.StartDate) & "' and " & tableName & ".systemtime<'" & SqlDateText(dm.EndDate) & "') )  "
            End If
            If Not isContainsInvalid Then
                mySqlStr = mySqlStr & " and " & tableName & ".IsNavigation <> 0 "
            End If
            ' Empty entries are dropped, so "A,,B," gives A and B. These become @tid0 and @tid1 in
            ' the IN list and are bound as command parameters rather than pasted into the SQL. An
            ' empty or all-comma list produces "in()", the command fails, and this period returns
            ' Nothing.
            Dim tids() As String = tidList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim tidNames As New List(Of String)
            For i As Integer = 0 To tids.Length - 1
                tidNames.Add("@tid" & i)
            Next
            mySqlStr = mySqlStr & " and vehicle.terminalid in(" & String.Join(",", tidNames.ToArray()) & ")"
            mySqlStr = mySqlStr & " order by PlanetTime asc  "

            Dim ans As New List(Of ClassSendMsg)
            ' The systemtime rewrite runs on the finished text before the command is created. The
            ' @tidN names do not contain that word, so they are unaffected.
            mySqlStr = mySqlStr.Replace("systemtime", "PlanetTime")
            ' SqlGetReader is not used here because the terminal ids need parameters bound on the
            ' command.
            Using sqlComm As New SqlClient.SqlCommand(mySqlStr, dbConn)
                For i As Integer = 0 To tids.Length - 1
                    sqlComm.Parameters.AddWithValue("@tid" & i, tids(i))
                Next
                Using dbReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader
                    Do While dbReader.Read
                        Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect, False)
                        If Not (m Is Nothing) Then
                            ans.Add(m)
                        End If
                    Loop
                End Using
            End Using
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPlanetDataByTidList")
        End Try
        Return Nothing
    End Function

#End Region

#Region "由0时到当前时刻最近一次有效gps点"

    ''' <summary>
    ''' 由0时到当前时刻最近一次有效gps点
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="sqlConn"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastValidPlanetDataByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' Searches backwards for the newest valid fix, meaning IsNavigation 1 or 2, starting from
        ' Now and stopping at the first hit. It tries up to 30 daily tables, or 2 tables under any
        ' other storage type.
        Try
            Dim tableName As String
            tableName = GetTableName(Now, EnumTableName.planetdata, tableStoreType)
            Dim baseTime As Date = Now
            Dim m As Integer = 0
            Dim n As Integer
            ' n is the number of steps back: 30 days for daily tables and 2 otherwise, which for
            ' monthly tables means the current and the previous month.
            Select Case tableStoreType
                Case EnumTableStoreType.byDaily
                    n = 30
                Case Else
                    n = 2
            End Select
            '从当天回溯到上个月整体
            Do While m < n
                ' Trace with Now on the 15th. Under byDaily, m=0 queries the 15th's table and m=29
                ' the table 29 days earlier. Under byMonth, m=0 queries this month's table and m=1
                ' last month's.
                Dim baseDate As Date = Now
                Select Case tableStoreType
                    Case EnumTableStoreType.byDaily
                        baseDate = DateAdd(DateInterval.Day, -m, baseTime)
                    Case EnumTableStoreType.byMonth
                        baseDate = DateAdd(DateInterval.Month, -m, baseTime)
                End Select
                ' The private overload returns Nothing both when no row is found and when an error
                ' is logged, so either case moves the search one step further back.
                Dim ans As ClassSendMsg = GetLastValidPlanetDataByTerminalid(baseDate, tid, sqlConn, err, isCorrect, tableStoreType)
                If ans IsNot Nothing Then
                    Return ans
                End If
                m += 1
            Loop
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastValidPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Queries one table for the newest valid fix at or after a lower bound. The bound is the first
    ''' day of d's month, or midnight of d for daily tables. For example, d on the 15th at 09:30
    ''' gives the 1st at 00:00 under byMonth and the 15th at 00:00 under byDaily.
    ''' </summary>
    Private Function GetLastValidPlanetDataByTerminalid(ByVal d As Date, ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        Try
            Dim baseTime As Date = New Date(d.Year, d.Month, 1)
            If tableStoreType = EnumTableStoreType.byDaily Then
                baseTime = d.Date
            End If
            Dim tableName As String
            tableName = GetTableName(d, EnumTableName.planetdata, tableStoreType)
            ' Single quotes in the terminal id are doubled so it stays inside the quoted literal.
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            sqlstr = "SELECT  top 1 " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  " & tableName & _
            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
            " WHERE   Vehicle.TerminalID = '" & tid & "' and (" & tableName & ".IsNavigation=1 or " & tableName & ".IsNavigation=2) and " & tableName & ".SystemTime>='" & SqlDateText(baseTime) & "' " & _
            " order by " & tableName & ".systemtime desc "
            ' err receives the SQL text and loses its previous content. After the call it holds
            ' the last query tried, not an error message.
            err = sqlstr
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastValidPlanetDataByTerminalid")
                With dbReader
                    ' TOP 1 with systemtime descending yields at most one row. If that row fails
                    ' to map, the loop ends and Nothing is returned.
                    Do While .Read
                        Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                        If Not (m Is Nothing) Then
                            Return m
                        End If
                    Loop
                End With
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastValidPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

#End Region

#Region "获得最新gps一条数据GetLastPlanetdataByTid"

    ''' <summary>
    ''' 获得最新gps一条数据GetLastPlanetdataByTid
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="tid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetdataByTid(ByVal dbStr As String, ByVal tid As String) As ClassSendMsg
        ' Opens a connection for the live-table lookup and delegates. An exception from opening it
        ' is logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetdataByTid(sqlConn, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetdataByTid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 获得最新gps一条数据GetLastPlanetdataByTid
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="tid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetdataByTid(ByVal sqlConn As SqlClient.SqlConnection, ByVal tid As String) As ClassSendMsg
        ' Reads planetdata joined to Vehicle for an exact TerminalID, with no ORDER BY, and
        ' returns whatever row the reader yields first. If that row fails to map, Nothing is
        ' returned at once without trying another.
        Try
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            sqlstr = "SELECT     Vehicle.TerminalID, planetdata.*" & _
        "  FROM         Vehicle INNER JOIN" & _
                      "  PlanetData ON Vehicle.VehicleSN = PlanetData.VehicleSN" & _
                      "  WHERE     Vehicle.TerminalID = '" & tid & "'"
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetdataByTid")
                With dbReader
                    Do While .Read
                        ' isContainsVno is False because this SELECT has no VehicleNO column, and
                        ' reading it would throw.
                        Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), False, False, False)
                        Return m
                    Loop
                End With
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetdataByTid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 获得最新gps一条数据GetLastPlanetdataByTid
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="tid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetdataByTidLike(ByVal dbStr As String, tidLen As Integer, tidLike As String, Optional isContainsSimNo As Boolean = False) As List(Of ClassSendMsg)
        ' Opens a connection for the pattern lookup and delegates. An exception from opening it is
        ' logged and returned as Nothing.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetdataByTidLike(sqlConn, tidLen, tidLike, isContainsSimNo)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetdataByTidLike")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 获得最新gps一条数据GetLastPlanetdataByTid,模糊tid产寻，结果可以是较多
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="tid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetdataByTidLike(ByVal sqlConn As SqlClient.SqlConnection, tidLen As Integer, tidLike As String, Optional isContainsSimNo As Boolean = False) As List(Of ClassSendMsg)
        ' Matches terminals by exact length and by a LIKE pattern that the caller supplies with
        ' its own wildcards. For example, tidLen 6 with "12%" finds six-character ids starting
        ' with 12. Only single quotes are escaped, so % and _ in tidLike act as wildcards.
        Try
            tidLike = Replace(tidLike, "'", "''")
            Dim sqlstr As String
            sqlstr = "SELECT     Vehicle.TerminalID,vehicle.simno, planetdata.*" & _
        "  FROM         Vehicle INNER JOIN" & _
                      "  PlanetData ON Vehicle.VehicleSN = PlanetData.VehicleSN" & _
                      "  WHERE     (LEN(Vehicle.TerminalID) = " & tidLen & ") AND (Vehicle.TerminalID LIKE '" & tidLike & "') "
            Dim ans As New List(Of ClassSendMsg)
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetdataByTidLike")
                With dbReader
                    Do While .Read
                        ' vehicle.simno is selected, so isContainsSimNo can put it into
                        ' MySendInfoSeq. VehicleNO is not selected, so isContainsVno stays False.
                        Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), False, False, isContainsSimNo)
                        If Not (m Is Nothing) Then
                            ans.Add(m)
                        End If
                    Loop
                    ' Returned after the reader is drained, so no matches give an empty list.
                    ' Nothing comes only from an exception.
                    Return ans
                End With
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetdataByTidLike")
        End Try
        Return Nothing
    End Function



    ''' <summary>
    ''' 获取终端最新gps有效数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastValidPlanetDataByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' Opens a connection for the backward search for a valid fix and delegates. Messages of
        ' exceptions thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastValidPlanetDataByTerminalid(tid, sqlConn, err, isCorrect, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastValidPlanetDataByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端从0点到当前时间最新的几条数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastTopPlanetDataByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, lastTopNum As Integer, ByVal baseTime As Date, isHasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Returns up to lastTopNum records strictly before baseTime, newest first. With
        ' isHasSpeed, only rows with speed > 10 are kept. Storage types other than byMonth and
        ' byDaily fall through to Nothing.
        Try
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            Select Case tableStoreType
                Case EnumTableStoreType.byMonth
                    Dim tableName As String
                    ' byMonth reads only the table for baseTime's month and does not look into
                    ' earlier months. If no row matches, the result is an empty list.
                    tableName = GetTableName(baseTime, EnumTableName.planetdata, tableStoreType)
                    sqlstr = "SELECT  top " & lastTopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                    " FROM  " & tableName & _
                    " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                    " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <'" & SqlDateText(baseTime) & "' order by systemtime desc "
                    If isHasSpeed Then
                        sqlstr = "SELECT  top " & lastTopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <'" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime desc "
                    End If
                    ' err is overwritten with the SQL text that is about to run.
                    err = sqlstr
                    Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastTopPlanetDataByTerminalid")
                        Dim ans As New List(Of ClassSendMsg)
                        With dbReader
                            Do While .Read
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                If Not (m Is Nothing) Then
                                    ans.Add(m)
                                End If
                            Loop
                            Return ans
                        End With
                    End Using
                Case EnumTableStoreType.byDaily
                    ' byDaily walks backwards one day at a time inside baseTime's month. For
                    ' baseTime on the 5th it reads the tables for the 5th, 4th, 3rd, 2nd and 1st.
                    ' Every query keeps SystemTime < baseTime, and the first day with rows wins,
                    ' so the results come from a single day.
                    For i As Integer = baseTime.Day To 1 Step -1
                        Dim tableName As String
                        ' DateAdd shifts baseTime by i - baseTime.Day days and keeps its time of
                        ' day. That date only selects the table.
                        tableName = GetTableName(DateAdd(DateInterval.Day, i - baseTime.Day, baseTime), EnumTableName.planetdata, tableStoreType)
                        sqlstr = "SELECT  top " & lastTopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <'" & SqlDateText(baseTime) & "' order by systemtime desc "
                        If isHasSpeed Then
                            sqlstr = "SELECT  top " & lastTopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                            " FROM  " & tableName & _
                            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                            " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <'" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime desc "
                        End If
                        err = sqlstr
                        Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastTopPlanetDataByTerminalid")
                            Dim ans As New List(Of ClassSendMsg)
                            With dbReader
                                Do While .Read
                                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                    If Not (m Is Nothing) Then
                                        ans.Add(m)
                                    End If
                                Loop
                                ' Days without matching rows fall through to the previous day. If
                                ' no day in the month has rows, the loop ends and Nothing is
                                ' returned rather than an empty list.
                                If ans.Count > 0 Then Return ans
                            End With
                        End Using
                    Next

            End Select
           
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastTopPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端从某个时间到当前时间最新的几条数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTopPlanetDataByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean, TopNum As Integer, ByVal baseTime As Date, hasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Opens a connection for the forward search and delegates. Messages of exceptions thrown
        ' here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetTopPlanetDataByTerminalid(tid, sqlConn, err, isCorrect, TopNum, baseTime, hasSpeed, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTopPlanetDataByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端从某个时间到当前时间最新的几条数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTopPlanetDataByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, TopNum As Integer, ByVal baseTime As Date, isHasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Returns up to TopNum records strictly after baseTime, oldest first. This is the forward
        ' counterpart of GetLastTopPlanetDataByTerminalid and uses the same speed > 10 option.
        Try
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            Select Case tableStoreType
                Case EnumTableStoreType.byMonth
                    Dim tableName As String
                    ' byMonth reads only the table for baseTime's month, so records in later
                    ' months are not reached.
                    tableName = GetTableName(baseTime, EnumTableName.planetdata, tableStoreType)
                    sqlstr = "SELECT  top " & TopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                    " FROM  " & tableName & _
                    " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                    " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime >'" & SqlDateText(baseTime) & "' order by systemtime asc "
                    If isHasSpeed Then
                        sqlstr = "SELECT  top " & TopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime >'" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime asc "
                    End If
                    err = sqlstr
                    Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetTopPlanetDataByTerminalid")

                        Dim ans As New List(Of ClassSendMsg)
                        With dbReader
                            Do While .Read
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                If Not (m Is Nothing) Then
                                    ans.Add(m)
                                End If
                            Loop
                            Return ans
                        End With
                    End Using
                Case EnumTableStoreType.byDaily
                    Dim baseDay As Integer = 0
                    ' The last day to scan is today when baseTime's month number equals the
                    ' current month number, and otherwise the last day of baseTime's month. For
                    ' example, baseTime on the 20th of a past 30-day month scans the tables for
                    ' days 20 through 30.
                    If baseTime.Month = Now.Month Then
                        baseDay = Now.Day
                    Else
                        baseDay = System.DateTime.DaysInMonth(baseTime.Year, baseTime.Month)
                    End If
                    For i As Integer = baseTime.Day To baseDay
                        ' everyBaseTime only selects the day's table. The time filter stays on
                        ' baseTime itself.
                        Dim everyBaseTime As Date = DateAdd(DateInterval.Day, i - baseTime.Day, baseTime)
                        Dim tableName As String
                        tableName = GetTableName(everyBaseTime, EnumTableName.planetdata, tableStoreType)
                        sqlstr = "SELECT  top " & TopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime >'" & SqlDateText(baseTime) & "' order by systemtime asc "
                        If isHasSpeed Then
                            sqlstr = "SELECT  top " & TopNum & "  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                            " FROM  " & tableName & _
                            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                            " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime >'" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime asc "
                        End If
                        err = sqlstr
                        Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetTopPlanetDataByTerminalid")
                            Dim ans As New List(Of ClassSendMsg)
                            With dbReader
                                Do While .Read
                                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                    If Not (m Is Nothing) Then
                                        ans.Add(m)
                                    End If
                                Loop
                                ' The first day that returns rows wins. If no day in the range has
                                ' rows, the method ends with Nothing.
                                If ans.Count > 0 Then Return ans
                            End With
                        End Using
                    Next

            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTopPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端在0点到某时刻loadon点
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataLoadedOnByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean, ByVal baseTime As Date, ByVal hasSpeed As Boolean, ByVal loadOnState As EnumLoadOnState, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' Opens a connection for the LoadedOn search and delegates. Messages of exceptions thrown
        ' here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataLoadedOnByTerminalid(tid, sqlConn, err, isCorrect, baseTime, hasSpeed, loadOnState, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataLoadedOnByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端在0点到某时刻loadon点
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataLoadedOnByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, ByVal baseTime As Date, isHasSpeed As Boolean, loadOnState As EnumLoadOnState, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' Finds the newest record at or before baseTime, inclusive, whose LoadedOn equals
        ' loadOnState. With isHasSpeed, the row must also have speed > 10.
        Try
            ' The enum is converted to Byte and written into the SQL as a plain number for the
            ' LoadedOn comparison.
            Dim loadOnGisIndex As Byte = loadOnState
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            Select Case tableStoreType
                Case EnumTableStoreType.byDaily
                    ' Daily tables are searched backwards from baseTime's day to the 1st of the
                    ' same month, and the first table with a matching row ends the search.
                    For i As Integer = baseTime.Day To 1 Step -1
                        Dim tableName As String
                        tableName = GetTableName(DateAdd(DateInterval.Day, i - baseTime.Day, baseTime), EnumTableName.planetdata, tableStoreType)
                        sqlstr = "SELECT  top 1 " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' and LoadedOn=" & loadOnGisIndex & " order by systemtime desc "
                        If isHasSpeed Then
                            sqlstr = "SELECT  top 1  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                            " FROM  " & tableName & _
                            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                            " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "'  and LoadedOn=" & loadOnGisIndex & " and " & tableName & ".speed >10 order by systemtime desc "
                        End If
                        err = sqlstr
                        Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataLoadedOnByTerminalid")
                            ' The loop returns on the first row whatever the mapping gives. A row
                            ' that fails to map therefore yields Nothing without trying earlier
                            ' days.
                            While dbReader.Read
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                Return m
                            End While
                        End Using
                    Next
                ' byMonth reads only baseTime's monthly table. If it has no match, the method ends
                ' with Nothing.
                Case EnumTableStoreType.byMonth
                    Dim tableName As String
                    tableName = GetTableName(baseTime, EnumTableName.planetdata, tableStoreType)
                    sqlstr = "SELECT  top 1 " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                    " FROM  " & tableName & _
                    " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                    " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' and LoadedOn=" & loadOnGisIndex & " order by systemtime desc "
                    If isHasSpeed Then
                        sqlstr = "SELECT  top 1  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "'  and LoadedOn=" & loadOnGisIndex & " and " & tableName & ".speed >10 order by systemtime desc "
                    End If
                    err = sqlstr
                    Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataLoadedOnByTerminalid")
                        While dbReader.Read
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                            Return m
                        End While
                    End Using

            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataLoadedOnByTerminalid")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 查询某终端在0点到某时刻loadon点
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean, ByVal baseTime As Date, hasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' Opens a connection for the search at or before baseTime and delegates. Messages of
        ' exceptions thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByTerminalid(tid, sqlConn, err, isCorrect, baseTime, hasSpeed, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端在0点到某时刻最新一条数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="sqlConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean, ByVal baseTime As Date, isHasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As ClassSendMsg
        ' The same backward search as GetLastPlanetDataLoadedOnByTerminalid but with no LoadedOn
        ' filter: it returns the newest record at or before baseTime, with the optional speed > 10
        ' condition.
        Try
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            Select Case tableStoreType
                Case EnumTableStoreType.byDaily
                    ' For baseTime on the 3rd, the tables for the 3rd, 2nd and 1st are tried in
                    ' that order. Earlier months are not searched.
                    For i As Integer = baseTime.Day To 1 Step -1
                        Dim tableName As String
                        tableName = GetTableName(DateAdd(DateInterval.Day, i - baseTime.Day, baseTime), EnumTableName.planetdata, tableStoreType)
                        sqlstr = "SELECT  top 1 " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' order by systemtime desc "
                        If isHasSpeed Then
                            sqlstr = "SELECT  top 1  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                            " FROM  " & tableName & _
                            " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                            " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime desc "
                        End If
                        err = sqlstr
                        Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataLoadedOnByTerminalid")
                            While dbReader.Read
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                                ' Returns on the first row even if mapping fails, ending the
                                ' search.
                                Return m
                            End While
                        End Using
                    Next
                Case EnumTableStoreType.byMonth
                    Dim tableName As String
                    ' byMonth reads a single table chosen from baseTime.
                    tableName = GetTableName(baseTime, EnumTableName.planetdata, tableStoreType)
                    sqlstr = "SELECT  top 1 " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                    " FROM  " & tableName & _
                    " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                    " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' order by systemtime desc "
                    If isHasSpeed Then
                        sqlstr = "SELECT  top 1  " & tableName & ".*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
                        " FROM  " & tableName & _
                        " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN" & _
                        " WHERE     (Vehicle.TerminalID = '" & tid & "') and SystemTime <='" & SqlDateText(baseTime) & "' and " & tableName & ".speed >10 order by systemtime desc "
                    End If
                    err = sqlstr
                    Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByTerminalid")
                        While dbReader.Read
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                            Return m
                        End While
                    End Using

            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询某终端从0点到当前时间最新的几条数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="err"></param>
    ''' <param name="dbStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastTopPlanetDataByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean, lastTopNum As Integer, ByVal baseTime As Date, hasSpeed As Boolean, tableStoreType As ModulePublicFunction.EnumTableStoreType) As List(Of ClassSendMsg)
        ' Opens a connection for the backward top-N search and delegates. Messages of exceptions
        ' thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastTopPlanetDataByTerminalid(tid, sqlConn, err, isCorrect, lastTopNum, baseTime, hasSpeed, tableStoreType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastTopPlanetDataByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

#End Region

#Region "获取终端最新gps数据"

    ''' <summary>
    ''' 获取终端最新gps数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="myConn"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByTerminalid(ByVal tid As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Searches the live planetdata table with LIKE '%tid%', which is a substring match. For
        ' example, tid "123" matches any terminal whose id contains 123. The newest matching
        ' record across all those vehicles is returned, and rows that fail to map are passed over.
        Try
            tid = Replace(tid, "'", "''")
            Dim sqlstr As String
            sqlstr = "SELECT   planetdata.*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  planetdata INNER JOIN  Vehicle ON planetdata.VehicleSN = Vehicle.VehicleSN" & _
            " WHERE     (Vehicle.TerminalID like '%" & tid & "%') order by systemtime desc "
            ' err receives the SQL text before the query runs.
            err = sqlstr
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByTerminalid")
                Do While dbReader.Read
                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                    If Not (m Is Nothing) Then
                        Return m
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByTerminalid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 获取终端最新gps数据
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="dbStr"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByTerminalid(ByVal tid As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Opens a connection for the substring lookup and delegates. Messages of exceptions thrown
        ' here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByTerminalid(tid, sqlConn, err, isCorrect)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByTerminalid")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

#End Region

#Region "按车牌查询GPS最新数据"

    ''' <summary>
    ''' 按车牌查询GPS最新数据
    ''' </summary>
    ''' <param name="vno"></param>
    ''' <param name="dbStr"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVehicleNo(ByVal vno As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Opens a connection for the vehicle-number lookup and delegates. Messages of exceptions
        ' thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByVehicleNo(vno, sqlConn, err, isCorrect)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleNo")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按车牌查询GPS最新数据
    ''' </summary>
    ''' <param name="vno"></param>
    ''' <param name="myConn"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVehicleNo(ByVal vno As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Exact match on Vehicle.VehicleNO in the live table, newest first. The first row that
        ' maps successfully is returned.
        Try
            vno = Replace(vno, "'", "''")
            Dim sqlstr As String
            sqlstr = "SELECT   planetdata.*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  planetdata INNER JOIN  Vehicle ON planetdata.VehicleSN = Vehicle.VehicleSN" & _
            " WHERE     (Vehicle.VehicleNO = '" & vno & "') order by systemtime desc "
            err = sqlstr
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByVehicleNo")
                Do While dbReader.Read
                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                    If Not (m Is Nothing) Then
                        Return m
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleNo")
            ' Unlike most single-connection overloads, this one also appends the exception message
            ' to err.
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按车牌查询GPS最新数据
    ''' </summary>
    ''' <param name="vno"></param>
    ''' <param name="myConn"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVehicleSnList(ByVal vsnList As String, ByVal sqlConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Returns every live-table row for the listed vehicle serial numbers, newest first, with
        ' one element per row.
        Try
            ' Empty entries are dropped, and each remaining entry goes through CLng. Non-numeric
            ' text such as "5a" throws, and the whole call returns Nothing.
            Dim s() As String = vsnList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim m As String = String.Empty
            For Each ss As String In s
                ' Each number adds "planetdata.VehicleSN = n or ". For example, "5,7" builds
                ' "planetdata.VehicleSN = 5 or planetdata.VehicleSN = 7 or ".
                m = m & "planetdata.VehicleSN = " & CLng(ss) & " or "
            Next
            ' The trailing "or " is cut off by checking the last three characters. With no
            ' entries, m is empty and Mid gets a start below 1, which throws, so an empty list
            ' returns Nothing.
            Dim m1 As String = Mid(m, m.Length - 3 + 1, 3)
            If m1 = "or " Then
                m = Mid(m, 1, m.Length - 3)
            End If
            Dim sqlstr As String
            sqlstr = "SELECT   planetdata.*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  planetdata INNER JOIN  Vehicle ON planetdata.VehicleSN = Vehicle.VehicleSN" & _
            " WHERE    " & m
            ' err receives the SQL text before ORDER BY is appended.
            err = sqlstr
            sqlstr = sqlstr & " order by systemtime desc "
            Dim ans As New List(Of ClassSendMsg)
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByVehicleSnList")
                Do While dbReader.Read
                    Dim ms As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                    If Not (ms Is Nothing) Then
                        ans.Add(ms)
                    End If
                Loop
            End Using
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSnList")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Opens a connection for the serial-number list lookup and delegates. Messages of exceptions
    ''' thrown here are appended to err.
    ''' </summary>
    Public Function GetLastPlanetDataByVehicleSnList(ByVal vsnList As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByVehicleSnList(vsnList, sqlConn, err, isCorrect)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSnList")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function
#End Region

#Region "获取指定车牌列表的最后一个gps数据"

    ''' <summary>
    ''' 获取指定车牌列表的最后一个gps数据
    ''' </summary>
    ''' <param name="vno"></param>
    ''' <param name="dbStr"></param>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVnoList(ByVal vnoList As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Opens its own connection, since there is no SqlConnection overload. Rows are returned
        ' newest first, one element per live-table row.
        Try
            Dim sqlTidList As String
            ' The WHERE condition for the comma-separated vehicle numbers on Vehicle.VehicleNo
            ' comes entirely from ModulePublicFunction.GetSQLStatementsSplitWithCommaLike.
            sqlTidList = ModulePublicFunction.GetSQLStatementsSplitWithCommaLike(vnoList, "Vehicle.VehicleNo")
            Dim sqlstr As String
            sqlstr = "SELECT   planetdata.*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  planetdata INNER JOIN  Vehicle ON planetdata.VehicleSN = Vehicle.VehicleSN" & _
            " WHERE  " & sqlTidList
            err = sqlstr
            sqlstr = sqlstr & " order by systemtime desc "
            Dim ans As New List(Of ClassSendMsg)
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByVnoList")
                    Do While dbReader.Read
                        Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                        If Not (m Is Nothing) Then
                            ans.Add(m)
                        End If
                    Loop
                End Using
            End Using
            Return ans
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVnoList")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function
#End Region

#Region "按车辆序号查询GPS最新数据"

    ''' <summary>
    ''' 按车辆序号查询GPS最新数据
    ''' </summary>
    ''' <param name="vsn"></param>
    ''' <param name="myConn"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVehicleSn(ByVal vsn As Integer, ByVal sqlConn As SqlClient.SqlConnection, ByVal recDate As Date, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Newest live-table record for one vehicle serial number. The integer is written into the
        ' SQL as a number, and err receives the SQL text.
        Try
            Dim sqlstr As String
            sqlstr = "SELECT   planetdata.*, Vehicle.VehicleNO, Vehicle.TerminalID" & _
            " FROM  planetdata INNER JOIN  Vehicle ON planetdata.VehicleSN = Vehicle.VehicleSN" & _
            " WHERE     (planetdata.VehicleSN = " & vsn & ") order by systemtime desc "
            err = sqlstr
            Using dbReader As SqlClient.SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetLastPlanetDataByVehicleSn")
                Do While dbReader.Read
                    Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("TerminalID"), True, isCorrect)
                    If Not (m Is Nothing) Then
                        Return m
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSN")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 按车辆序号查询GPS最新数据
    ''' </summary>
    ''' <param name="vsn"></param>
    ''' <param name="dbStr"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByVehicleSn(ByVal vsn As Integer, ByVal dbStr As String, ByVal recDate As Date, ByRef err As String, isCorrect As Boolean) As ClassSendMsg
        ' Opens a connection for the serial-number lookup and delegates. Messages of exceptions
        ' thrown here are appended to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByVehicleSn(vsn, sqlConn, recDate, err, isCorrect)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSN")
            err = err & ex.Message
        End Try
        Return Nothing
    End Function

#End Region

#Region "获取指定用户分组下每一个车辆的最新GPS数据"

    ''' <summary>
    ''' 获取指定用户分组下每一个车辆的最新GPS数据
    ''' </summary>
    ''' <param name="userName">用户名称</param>
    ''' <param name="dbStr"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByUsernameWithVno(ByVal userName As String, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Runs the stored procedure GetLastPlanetDataWithVNOByUsername with the user name bound as
        ' @userName. No quote escaping is needed because the name is never part of the SQL text.
        Try
            Dim ans As New List(Of ClassSendMsg)
            ' err is cleared first, so after a successful call it is empty, and after a failure it
            ' holds only this call's exception message.
            err = ""
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Using sqlComm As New SqlClient.SqlCommand("GetLastPlanetDataWithVNOByUsername", sqlConn)
                    With sqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@userName", userName)
                        Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                            Do While dbReader.Read
                                ' The terminalid column from the procedure fills MyTerminalID, and
                                ' vehicleno is read because isContainsVno is True.
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("terminalid"), True, isCorrect)
                                If Not (m Is Nothing) Then
                                    ans.Add(m)
                                End If
                            Loop
                        End Using
                    End With
                End Using
            End Using
            Return ans
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByUsernameWithVno")
        End Try
        Return Nothing
    End Function

#End Region

#Region "更新gps"

    ''' <summary>
    ''' Opens a connection for the update and delegates. An exception here is swallowed without
    ''' logging and reported as -1.
    ''' </summary>
    Public Function UpdateLastPlanetdataByVsn(ByVal dbStr As String, lng As Double, lat As Double, vsn As Integer) As Integer
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return UpdateLastPlanetdataByVsn(sqlConn, lng, lat, vsn)
            End Using
        Catch ex As Exception

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Overwrites both the raw and the Big coordinate columns of every planetdata row for the
    ''' vehicle with the same lng/lat. The result is whatever SqlExecuteNonQuery reports, or -1 if
    ''' an exception is caught.
    ''' </summary>
    Public Function UpdateLastPlanetdataByVsn(ByVal sqlConn As SqlClient.SqlConnection, lng As Double, lat As Double, vsn As Integer) As Integer
        Try
            ' The numbers go into the SQL through String.Format, with lng in {0} and lat in {1}.
            ' Each is written into two columns.
            Dim sqlstr As String = String.Format("update planetdata set Longitude={0},Latitude={1},BigLatitude={1},BigLongitude={0} where vehiclesn={2}", lng, lat, vsn)
            Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)

        Catch ex As Exception
        End Try
        Return -1
    End Function

#End Region

#Region "获取指定中心下每一个车辆的GPS最新数据"

    ''' <summary>
    ''' 获取指定中心下每一个车辆的GPS最新数据
    ''' </summary>
    ''' <param name="csn">中心序号</param>
    ''' <param name="dbStr"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByCentersnWithVnoNoVsn(ByVal csn As Integer, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Runs the stored procedure GetLastPlanetDataWithVNO for the center on a connection opened
        ' here, and takes MyTerminalID from the terminalid column.
        Try
            Dim ans As New List(Of ClassSendMsg)
            ' err is cleared up front, so a successful call leaves it empty.
            err = ""
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Using sqlComm As New SqlClient.SqlCommand("GetLastPlanetDataWithVNO", sqlConn)
                    With sqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@csn", csn)
                        Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                            Do While dbReader.Read
                                Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("terminalid"), True, isCorrect, False)
                                If Not (m Is Nothing) Then
                                    ans.Add(m)
                                End If
                            Loop
                        End Using
                    End With
                End Using
            End Using
            Return ans
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByCentersnWithVnoNoVsn")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 获取指定中心下每一个车辆的GPS最新数据
    ''' </summary>
    ''' <param name="csn">中心序号</param>
    ''' <param name="dbStr"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByCentersnWithVno(ByVal csn As Integer, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Opens a connection for the center lookup and delegates. Exception messages are appended
        ' to err.
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastPlanetDataByCentersnWithVno(csn, sqlConn, err, isCorrect)
            End Using
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByCentersnWithVno")
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' 获取指定中心下每一个车辆的GPS最新数据
    ''' </summary>
    ''' <param name="csn">中心序号</param>
    ''' <param name="myConn"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByCentersnWithVno(ByVal csn As Integer, ByVal myConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Same procedure as the overload above, but the vehiclesn column value is what lands in
        ' MyTerminalID.
        Try
            Dim ans As New List(Of ClassSendMsg)
            err = ""
            Using sqlComm As New SqlClient.SqlCommand("GetLastPlanetDataWithVNO", myConn)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@csn", csn)
                    Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                        Do While dbReader.Read
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("vehiclesn"), True, isCorrect)
                            If Not (m Is Nothing) Then
                                ans.Add(m)
                            End If
                        Loop
                    End Using
                End With
            End Using
            Return ans
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByCentersnWithVno")
        End Try
        Return Nothing
    End Function
#End Region

  
   
#Region "获取指定中心下每一个车辆的GPS最新数据"

    ''' <summary>
    ''' 获取指定中心下每一个车辆的GPS最新数据
    ''' </summary>
    ''' <param name="csn">中心序号</param>
    ''' <param name="myConn"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByCentersn(ByVal csn As Integer, ByVal myConn As SqlClient.SqlConnection, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Runs the stored procedure GetLastPlanetData for the center. isContainsVno is False, so
        ' no vehicle number is read, and MyTerminalID receives the vehiclesn value.
        Try
            Dim ans As New List(Of ClassSendMsg)
            err = ""
            Using sqlComm As New SqlClient.SqlCommand("GetLastPlanetData", myConn)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@csn", csn)
                    Using dbReader As SqlClient.SqlDataReader = .ExecuteReader
                        Do While dbReader.Read
                            Dim m As ClassSendMsg = GetPlanetDataFromReader(dbReader, dbReader.Item("vehiclesn"), False, isCorrect)
                            If Not (m Is Nothing) Then
                                ans.Add(m)
                            End If
                        Loop
                    End Using
                End With
            End Using
            Return ans
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSN")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 获取指定中心下每一个车辆的GPS最新数据
    ''' </summary>
    ''' <param name="csn">中心序号</param>
    ''' <param name="dbStr"></param>
    ''' <param name="err">返回成功或原因</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastPlanetDataByCentersn(ByVal csn As Integer, ByVal dbStr As String, ByRef err As String, isCorrect As Boolean) As List(Of ClassSendMsg)
        ' Opens a connection, clears err and delegates. Failures are logged under the tag
        ' GetLastPlanetDataByVehicleSN.
        Try
            Dim ans As New List(Of ClassSendMsg)
            err = ""
            Using myConn As New SqlClient.SqlConnection(dbStr)
                myConn.Open()
                Return GetLastPlanetDataByCentersn(csn, myConn, err, isCorrect)
            End Using
        Catch ex As Exception
            err = err & ex.Message
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastPlanetDataByVehicleSN")
        End Try
        Return Nothing
    End Function


#End Region

#Region "将sqldatareader内gps信息映射到classsendmsg"

    ''' <summary>
    ''' 将sqldatareader内gps信息映射到classsendmsg
    ''' </summary>
    ''' <param name="r"></param>
    ''' <param name="tid">终端id，不需要读取返回字符串.empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataFromReader(ByVal r As SqlClient.SqlDataReader, ByVal tid As String, ByVal isContainsVno As Boolean, ByVal isCorrect As Boolean, Optional ByVal isContainsSimNo As Boolean = False) As ClassSendMsg
        ' Maps the current reader row to a ClassSendMsg. It reads a fixed set of columns, unpacks
        ' the comma-separated areaname text into extra fields, and then applies the position,
        ' vehicle number and SIM options. Any column read that fails, for example one missing from
        ' the SELECT, makes the whole record Nothing.
        Try
            Dim rm As New ClassSendMsg
            With r
                ' Each mapped record carries AckInfo.RecIntervalPosition as its protocol number.
                rm.MyProtocolNo = AckInfo.RecIntervalPosition
                ' tid is stored as given. Callers pass an empty string when their query has no
                ' TerminalID, and some pass the vehiclesn value.
                rm.MyTerminalID = tid
                rm.MyRecLongtitude = .Item("Longitude")
                rm.MyRecLatitude = .Item("Latitude")
                rm.IsPowerOn = .Item("poweron")
                rm.IsLoadOn = .Item("LoadedOn")
                rm.Oil = ModuleFuctions.isSingleDbNull(r, "oil")
                rm.Distance = ModuleFuctions.isSingleDbNull(r, "mile")
                rm.temp = .Item("temp")
                rm.altitude = .Item("altitude")
                rm.voltage = .Item("voltage")
                rm.IsValideGpsInfo = .Item("IsNavigation")
                rm.MyRecDate = ModuleFuctions.isDateDbNull(r, "PlanetTime")
                rm.MyRecSpeed = ModuleFuctions.isByteDbNull(r, "Speed")
                rm.MyRecAngel = r("Direction")
                ' The Big coordinates are scaled by 100000 into MyRecBytesTotal and MyRecInterval.
                ' For example, a BigLongitude of 113.12345 becomes 11312345.
                rm.MyRecBytesTotal = .Item("BigLongitude") * 100000.0
                rm.MyRecInterval = .Item("BigLatitude") * 100000.0
                ' MyRemotePort carries the vehicle serial number, so every query using this mapper
                ' must select vehiclesn, which planetdata.* supplies.
                rm.MyRemotePort = .Item("vehiclesn")
                Dim pp As String = ModuleFuctions.isStrDbNullReturnEmpty(r, "areaname")
                ' Only areaname text longer than five characters is parsed. Shorter text, such as
                ' an empty string, leaves these fields at their defaults.
                If pp.Length > 5 Then
                    Try
                        Dim s As String() = pp.Split(",")
                        Dim i As Integer = 0
                        ' The first eight fields are read in a fixed order: LastAccStateTime,
                        ' CurAccStateTime, LastLoadOnState, LastLoadOnTime, CurLoadOnTime,
                        ' DataUsage, presure, weight. With fewer fields, s(i) throws and the inner
                        ' Catch logs it, but fields already set stay and the record is still
                        ' returned.
                        rm.LastAccStateTime = IsDBStrEmptyULong(s(i))
                        ' Times above 1000000 are treated as unusable and reset to 0. The same
                        ' rule is applied to each following time field.
                        If (rm.LastAccStateTime > 1000000) Then
                            rm.LastAccStateTime = 0
                        End If
                        i = i + 1
                        rm.CurAccStateTime = IsDBStrEmptyULong(s(i))
                        If (rm.CurAccStateTime > 1000000) Then
                            rm.CurAccStateTime = 0
                        End If
                        i = i + 1
                        rm.LastLoadOnState = IsDBStrEmptyByte(s(i))
                        If (rm.LastLoadOnState > 1000000) Then
                            rm.LastLoadOnState = EnumLoadOnState.反转
                        End If
                        i = i + 1
                        rm.LastLoadOnTime = IsDBStrEmptyULong(s(i))
                        If (rm.LastLoadOnTime > 1000000) Then
                            rm.LastLoadOnTime = 0
                        End If
                        i = i + 1
                        rm.CurLoadOnTime = IsDBStrEmptyULong(s(i))
                        If (rm.CurLoadOnTime > 1000000) Then
                            rm.CurLoadOnTime = 0
                        End If
                        i = i + 1
                        rm.DataUsage = IsDBStrEmptyULong(s(i))
                        i = i + 1
                        rm.presure = IsDBStrEmptyDouble(s(i))
                        i = i + 1
                        rm.weight = IsDBStrEmptyDouble(s(i))
                        i = i + 1
                        ' Optional trailing groups follow the first eight fields, each read only
                        ' if more fields remain: AccX/AccY/AccZ, then ps1–ps4 and pd1–pd4, then
                        ' humidity, then ocSensor. Lists of 8, 11, 19, 20 or 21 fields parse
                        ' without error, while other lengths stop partway through a group.
                        If s.Length > i Then
                            rm.AccX = s(i)
                            i = i + 1
                            rm.AccY = s(i)
                            i = i + 1
                            rm.AccZ = s(i)
                            i = i + 1
                        End If
                        If s.Length > i Then
                            rm.ps1 = s(i)
                            i = i + 1
                            rm.ps2 = s(i)
                            i = i + 1
                            rm.ps3 = s(i)
                            i = i + 1
                            rm.ps4 = s(i)
                            i = i + 1
                            rm.pd1 = s(i)
                            i = i + 1
                            rm.pd2 = s(i)
                            i = i + 1
                            rm.pd3 = s(i)
                            i = i + 1
                            rm.pd4 = s(i)
                            i = i + 1
                        End If
                        If s.Length > i Then
                            rm.humidity = s(i)
                            i = i + 1
                        End If
                        If s.Length > i Then
                            rm.ocSensor = s(i)
                            i = i + 1
                        End If
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTrackData215")
                    End Try
                End If


                ' isCorrect replaces the position with BigLongitude/BigLatitude. The scaled copies
                ' above were already taken from those same columns.
                If isCorrect Then
                    rm.MyRecLongtitude = .Item("BigLongitude")
                    rm.MyRecLatitude = .Item("BigLatitude")
                End If
                ' vehicleno is read only on request because many queries do not select it. On
                ' SqlDataReader, reading a missing column throws, which would turn the whole
                ' record into Nothing.
                If isContainsVno Then
                    rm.MySendInfoSeq = .Item("vehicleno")
                    rm.Vno = .Item("vehicleno")
                End If
                ' When both flags are set, simno overwrites the vehicle number that was just put
                ' into MySendInfoSeq.
                If isContainsSimNo Then
                    rm.MySendInfoSeq = .Item("simno")
                End If
                ' Positions are rounded to six decimals by formatting and assigning back; for
                ' example, 113.1234567 becomes 113.123457. Oil and weight are rounded to two
                ' decimals, so 12.3456 becomes 12.35.
                rm.MyRecLongtitude = rm.MyRecLongtitude.ToString("f6")
                rm.MyRecLatitude = rm.MyRecLatitude.ToString("f6")
                rm.Oil = rm.Oil.ToString("f2")
                rm.weight = rm.weight.ToString("f2")
            End With

            Return rm
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTrackData21")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts one areaname field to Byte. Empty or non-numeric text gives 0, and numeric text
    ''' goes through implicit conversion, so "3.7" gives 4. Out-of-range values such as "300", and a
    ''' null string, throw inside the Try and also give 0.
    ''' </summary>
    Public Function IsDBStrEmptyByte(ByVal s As String) As Byte
        Try
            If s.Length > 0 Then
                If IsNumeric(s) Then
                    Return s
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception

        End Try
        Return 0
    End Function


    ''' <summary>
    ''' ULong version of the field converter. "12" gives 12, while empty or non-numeric text gives
    ''' 0. Negative numbers such as "-5" overflow inside the Try and also give 0.
    ''' </summary>
    Public Function IsDBStrEmptyULong(ByVal s As String) As ULong
        Try
            If s.Length > 0 Then
                If IsNumeric(s) Then
                    Return s
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception

        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Double version of the field converter. "2.5" gives 2.5, and empty, non-numeric or null input
    ''' gives 0.
    ''' </summary>
    Public Function IsDBStrEmptyDouble(ByVal s As String) As Double
        Try
            If s.Length > 0 Then
                If IsNumeric(s) Then
                    Return s
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception

        End Try
        Return 0
    End Function

#End Region

#Region "将datarow内gps信息映射到classsendmsg"

    ''' <summary>
    ''' 将sqldatareader内gps信息映射到classsendmsg
    ''' </summary>
    ''' <param name="r"></param>
    ''' <param name="tid">终端id，不需要读取返回字符串.empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPlanetDataFromReader(ByVal r As DataRow, ByVal tid As String) As ClassSendMsg
        ' DataRow variant with a smaller mapping. temp, altitude and voltage go through
        ' ModuleFuctions helpers instead of direct reads. There is no areaname parsing, no vehicle
        ' serial, no vehicle number, no corrected position and no rounding. Any failed column read
        ' returns Nothing.
        Try
            Dim rm As New ClassSendMsg
            With r
                rm.MyProtocolNo = AckInfo.RecIntervalPosition
                rm.MyTerminalID = tid
                rm.MyRecLongtitude = .Item("Longitude")
                rm.MyRecLatitude = .Item("Latitude")
                rm.IsPowerOn = .Item("poweron")
                rm.IsLoadOn = .Item("LoadedOn")
                rm.Oil = ModuleFuctions.isSingleDbNull(r, "oil")
                rm.Distance = ModuleFuctions.isSingleDbNull(r, "mile")
                rm.temp = ModuleFuctions.isSingleDbNull(r, "temp")
                rm.altitude = ModuleFuctions.isUshortDbNull(r, "altitude")
                rm.voltage = ModuleFuctions.isSingleDbNull(r, "voltage")
                rm.IsValideGpsInfo = .Item("IsNavigation")
                rm.MyRecDate = ModuleFuctions.isDateDbNull(r, "PlanetTime")
                rm.MyRecSpeed = ModuleFuctions.isByteDbNull(r, "Speed")
                rm.MyRecAngel = r("Direction")
                ' As in the reader version, the Big coordinates are multiplied by 100000 into
                ' MyRecBytesTotal and MyRecInterval, while the reported position stays the raw
                ' Longitude/Latitude.
                rm.MyRecBytesTotal = .Item("BigLongitude") * 100000.0
                rm.MyRecInterval = .Item("BigLatitude") * 100000.0
            End With
            Return rm
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTrackData211")
        End Try
        Return Nothing
    End Function


#End Region


End Class
