Imports System.Data.SqlClient

''' <summary>
''' Writes trip records to the TaxiRunningInfo table and updates their rating. Each operation has a
''' connection-string overload that opens a connection and delegates to one taking an open
''' SqlConnection. Exceptions in either are logged and reported as -1, so -1 means failure while 0
''' means no rows matched.
''' </summary>
Public Class ClassTaxiRunningInfoManager
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTaxiRunningInfo) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' The inner overload catches its own errors and returns -1, so this catch only
                ' sees connection failures.
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiRunningInfoManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The connection must already be open, and it is neither opened nor closed here.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassTaxiRunningInfo) As Integer
        Try
            ' Each parameter takes its value from the property of the same name. AddWithValue
            ' infers SQL types from the .NET types, so Decimal coordinates and fares go as decimal
            ' and Date values as datetime.
            Dim sql As String = "INSERT INTO TaxiRunningInfo (terminalID, vehicleNo, beginDate, endDate, createDate, startLng, startLat, endLng, endLat, startAddr, endAddr, " &
                "countDistance, loadOffDistance, currentCarNumber, extendFei, tradeFei, tradeType, weiTimeSecond, yingYunZheng, yingYunID, zhiGeZheng, dianZhaoID, pingJia) VALUES " &
                "(@terminalID, @vehicleNo, @beginDate, @endDate, @createDate, @startLng, @startLat, @endLng, @endLat, @startAddr, @endAddr, " &
                "@countDistance, @loadOffDistance, @currentCarNumber, @extendFei, @tradeFei, @tradeType, @weiTimeSecond, @yingYunZheng, @yingYunID, @zhiGeZheng, @dianZhaoID, @pingJia)"
            Using cmd As New SqlCommand(sql, sqlConn)
                With cmd.Parameters
                    .AddWithValue("@terminalID", t.terminalID)
                    .AddWithValue("@vehicleNo", t.vehicleNo)
                    .AddWithValue("@beginDate", t.beginDate)
                    .AddWithValue("@endDate", t.endDate)
                    .AddWithValue("@createDate", t.createDate)
                    .AddWithValue("@startLng", t.startLng)
                    .AddWithValue("@startLat", t.startLat)
                    .AddWithValue("@endLng", t.endLng)
                    .AddWithValue("@endLat", t.endLat)
                    ' The empty-string defaults matter here, because a Nothing value leaves the
                    ' parameter unsupplied and the command fails.
                    .AddWithValue("@startAddr", t.startAddr)
                    .AddWithValue("@endAddr", t.endAddr)
                    .AddWithValue("@countDistance", t.countDistance)
                    .AddWithValue("@loadOffDistance", t.loadOffDistance)
                    .AddWithValue("@currentCarNumber", t.currentCarNumber)
                    .AddWithValue("@extendFei", t.extendFei)
                    .AddWithValue("@tradeFei", t.tradeFei)
                    .AddWithValue("@tradeType", t.tradeType)
                    .AddWithValue("@weiTimeSecond", t.weiTimeSecond)
                    .AddWithValue("@yingYunZheng", t.yingYunZheng)
                    .AddWithValue("@yingYunID", t.yingYunID)
                    .AddWithValue("@zhiGeZheng", t.zhiGeZheng)
                    .AddWithValue("@dianZhaoID", t.dianZhaoID)
                    .AddWithValue("@pingJia", t.pingJia)
                End With
                ' Returns 1 for a successful single-row insert.
                Return cmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiRunningInfoManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Sets the rating on trips matched by call, phone, company and vehicle within a creation-time
    ''' window, opening its own connection.
    ''' </summary>
    Public Function Update(ByVal dbStr As String, ByVal callIndex As Integer, ByVal callPhone As String, ByVal startTime As Date, ByVal endTime As Date, ByVal companyID As String, ByVal vsn As Integer, ByVal pingJia As EnumPingJiaQi) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, callIndex, callPhone, startTime, endTime, companyID, vsn, pingJia)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiRunningInfoManager_Update")
        End Try
        Return -1
    End Function

    Public Function Update(ByVal sqlConn As SqlConnection, ByVal callIndex As Integer, ByVal callPhone As String, ByVal startTime As Date, ByVal endTime As Date, ByVal companyID As String, ByVal vsn As Integer, ByVal pingJia As EnumPingJiaQi) As Integer
        Try
            ' The parameters map to differently named columns: callIndex to dianZhaoID, callPhone
            ' to zhiGeZheng, companyID to yingYunZheng and vsn to yingYunID. Both ends of the time
            ' window are inclusive.
            Dim sql As String = "UPDATE TaxiRunningInfo SET pingJia=@pingJia WHERE dianZhaoID=@dianZhaoID AND zhiGeZheng=@zhiGeZheng AND yingYunZheng=@yingYunZheng " &
                "AND yingYunID=@yingYunID AND createDate>=@startTime AND createDate<=@endTime"
            Using cmd As New SqlCommand(sql, sqlConn)
                With cmd.Parameters
                    ' The enum is stored as its integer value.
                    .AddWithValue("@pingJia", CInt(pingJia))
                    .AddWithValue("@dianZhaoID", callIndex)
                    .AddWithValue("@zhiGeZheng", callPhone)
                    .AddWithValue("@yingYunZheng", companyID)
                    .AddWithValue("@yingYunID", vsn)
                    ' With startTime 08:00 and endTime 09:00, rows created at exactly 08:00 or at
                    ' exactly 09:00 are both updated.
                    .AddWithValue("@startTime", startTime)
                    .AddWithValue("@endTime", endTime)
                End With
                ' Every matching row is updated, so the count can exceed one, and 0 means no trip
                ' matched.
                Return cmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiRunningInfoManager_Update")
        End Try
        Return -1
    End Function
End Class
