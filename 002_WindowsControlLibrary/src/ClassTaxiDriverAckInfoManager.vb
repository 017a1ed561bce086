Imports System.Data.SqlClient
Imports WindowsControlLibrary.Voice

''' <summary>
''' Reads and writes TaxiDriverAckInfo rows, the TaxiDriverAckInfoTmp table, and joined views that
''' attach call messages and TaxiFeiRecord fee data. Nearly every operation has two overloads: one
''' takes a connection string, opens a SqlConnection and delegates to the overload that takes an
''' open connection, which builds SQL text, reads rows through SqlGetReader and turns each row into
''' a ClassTaxiDriverAckInfo with GetFromReader. Errors are logged through My.Application.Log and
''' come back as Nothing for queries or -1 for writes, so callers test return values instead of
''' catching exceptions.
''' </summary>
Public Class ClassTaxiDriverAckInfoManager

    ''' <summary>
    ''' 根据callPhone查找最新的
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="callPhone"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAckInfoLastestByCallPhone(ByVal dbStr As String, ByVal callPhone As String) As ClassTaxiDriverAckInfo
        Try
            ' The inner overload catches its own errors, so this Catch mostly sees connection
            ' failures such as a bad connection string or an unreachable server. Using still
            ' disposes the connection when the Return inside the block runs.
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetAckInfoLastestByCallPhone(sqlconn, callPhone)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoLastestByCallPhone")
        End Try
        Return Nothing
    End Function

    Public Function GetAckInfoLastestByCallPhone(ByVal sqlConn As SqlConnection, ByVal callPhone As String) As ClassTaxiDriverAckInfo
        Try
            ' TOP 1 combined with ORDER BY createDate DESC picks the newest ack for this caller
            ' number. Replace doubles single quotes so the value stays inside its literal: O'Neil
            ' becomes 'O''Neil'.
            Dim sql As String = "SELECT     top 1 * FROM         TaxiDriverAckInfo where callPhoneNum='" & Replace(callPhone, "'", "''") & "' order by createDate desc"
            Using r = SqlGetReader(sqlConn, sql, "GetAckInfoLastestByCallPhone")
                ' The loop body returns on the first row. With no rows, or when GetFromReader
                ' yields Nothing for that row, control falls through to Return Nothing, which is
                ' the same value the error path gives, so callers cannot tell "not found" from
                ' failure.
                While r.Read
                    Dim ackinfo = GetFromReader(r, False)
                    Return ackinfo
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoLastestByCallPhone")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Connection wrapper: returns Nothing when the connection cannot be opened or the inner query
    ''' fails.
    ''' </summary>
    Public Function GetAckInfoByCallIDCallPhone(ByVal dbStr As String, ByVal callID As Integer, ByVal callPhone As String) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetAckInfoByCallIDCallPhone(sqlconn, callID, callPhone)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoByCallIDCallPhone")
        End Try
        Return Nothing
    End Function

    Public Function GetAckInfoByCallIDCallPhone(ByVal sqlConn As SqlConnection, ByVal callID As Integer, ByVal callPhone As String) As List(Of ClassTaxiDriverAckInfo)
        Try
            ' callID is an Integer and is concatenated without quotes. There is no ORDER BY, so
            ' the list comes back in whatever order the server returns rows, and several acks for
            ' one call can appear.
            Dim sql As String = "SELECT *  FROM TaxiDriverAckInfo where callID=" & callID & " and callPhoneNum='" & Replace(callPhone, "'", "''") & "'"
            Using r = SqlGetReader(sqlConn, sql, "GetAckInfoByCallIDCallPhone")
                ' The list is created before reading, so an empty list means "no matching rows"
                ' while Nothing means an exception was logged.
                Dim resultList As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    Dim ackinfo = GetFromReader(r, False)
                    ' Rows that GetFromReader cannot convert (it returns Nothing for them) are
                    ' skipped rather than ending the whole read.
                    If ackinfo IsNot Nothing Then
                        resultList.Add(ackinfo)
                    End If
                End While
                Return resultList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoByCallIDCallPhone")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 获取指定的集团下指定时间段
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <param name="csn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAckInfoByCsnDateCallType(ByVal dbStr As String, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal callSrc As EnumAccessDeviceType _
    ) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetAckInfoByCsnDateCallType(sqlConn, startTime, endTime, csn, callSrc)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoByCsnDateCallType")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns acks for vehicles grouped under one centre serial within an inclusive date range,
    ''' optionally limited to one call source. Results are ordered so each vehicle's acks are
    ''' contiguous and in time order.
    ''' </summary>
    Public Function GetAckInfoByCsnDateCallType(ByVal sqlConn As SqlConnection, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal callSrc As EnumAccessDeviceType _
      ) As List(Of ClassTaxiDriverAckInfo)
        Try
            ' The enum's numeric code is written into the SQL text as the callsrc value.
            Dim callSrcB = CByte(callSrc)

            ' The join matches Vehicle.TerminalID against the last 12 characters of ackTid. For a
            ' 15-character ackTid, LEN-11 is 4, so SUBSTRING(ackTid,4,12) returns characters 4
            ' through 15. Both date bounds are inclusive.
            Dim sql As String = "SELECT     TaxiDriverAckInfo.*  FROM         _Grouping INNER JOIN " & _
                                 " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
                                 " TaxiDriverAckInfo ON Vehicle.TerminalID = SUBSTRING( TaxiDriverAckInfo.ackTid,LEN(TaxiDriverAckInfo.ackTid)-11,12)" & _
                                " where _Grouping.CenterSN=" & csn & _
                                 " and TaxiDriverAckInfo.createDate>='" & SqlDateText(startTime) & "' and TaxiDriverAckInfo.createDate<='" & SqlDateText(endTime) & _
                                 "' and callsrc=" & callSrcB & _
                                " order by TaxiDriverAckInfo.ackVno,TaxiDriverAckInfo.createDate "
            ' Passing 所有 replaces the whole statement with one that has no callsrc condition.
            ' Otherwise both strings are the same, so any change to the joins, the date bounds or
            ' the ordering has to be made in both.
            If callSrc = EnumAccessDeviceType.所有 Then
                sql = "SELECT     TaxiDriverAckInfo.*  FROM         _Grouping " & _
                      "INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
                       " TaxiDriverAckInfo ON Vehicle.TerminalID = SUBSTRING( TaxiDriverAckInfo.ackTid,LEN(TaxiDriverAckInfo.ackTid)-11,12) " & _
                        " where _Grouping.CenterSN=" & csn & _
                                 " and TaxiDriverAckInfo.createDate>='" & SqlDateText(startTime) & "' and TaxiDriverAckInfo.createDate<='" & SqlDateText(endTime) & _
                                "'  order by TaxiDriverAckInfo.ackVno,TaxiDriverAckInfo.createDate "
            End If
            ' Reading, skipping unconvertible rows and returning an empty list for no matches work
            ' the same way as in GetAckInfoByCallIDCallPhone.
            Using r = SqlGetReader(sqlConn, sql, "GetAckInfoByCsnDateCallType")
                Dim resultList As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    Dim ackinfo = GetFromReader(r, False)
                    If ackinfo IsNot Nothing Then
                        resultList.Add(ackinfo)
                    End If
                End While
                Return resultList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoByCsnDateCallType")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 统计指定集团下的指定时间段指定类型的电召， 需要按小时进行统计
    ''' </summary>
    ''' <param name="dbStr">数据库连接</param>
    ''' <param name="startTime">开始时间</param>
    ''' <param name="endTime">结束时间</param>
    ''' <param name="csn">指定的集团</param>
    ''' <returns>返回按日，按小时统计的结果</returns>
    ''' <remarks></remarks>
    Public Function GetAckInfoCountByCsnDateCallTypeHour(ByVal dbStr As String, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal tag As Object) As List(Of ClassTaxiCallCountReportTotal)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetAckInfoCountByCsnDateCallTypeHour(sqlConn, startTime, endTime, csn, tag)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoCountByCsnDateCallTypeHour")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Hourly report: loads every matching ack once, then buckets the rows in memory by hour slot
    ''' and by call source. The result has one ClassTaxiCallCountReportTotal per slot.
    ''' </summary>
    Public Function GetAckInfoCountByCsnDateCallTypeHour(ByVal sqlConn As SqlConnection, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal tag As Object) As List(Of ClassTaxiCallCountReportTotal)
        Try

            ' DISTINCT collapses identical rows that the joins can repeat, for example when one
            ' vehicle matches several _Grouping rows whose centre is in the list. Unlike
            ' GetAckInfoByCsnDateCallType there is no callsrc filter, because every source is
            ' counted below.
            Dim sql As String = "SELECT distinct     TaxiDriverAckInfo.*  FROM         _Grouping INNER JOIN " & _
                                  " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
                                  " TaxiDriverAckInfo ON Vehicle.TerminalID = SUBSTRING( TaxiDriverAckInfo.ackTid,LEN(TaxiDriverAckInfo.ackTid)-11,12)" & _
                                  " where  TaxiDriverAckInfo.createDate>='" & SqlDateText(startTime) & "' and TaxiDriverAckInfo.createDate<='" & SqlDateText(endTime) & _
                                  "'  and _Grouping.CenterSN in "
            Dim uman As New ClassUserInfoManager
            ' The IN list is built from the CenterSN of each user record this call returns for
            ' csn. csn itself is included only if one of those records carries it.
            Dim userinfos = uman.GetAllUserinfoListInCentersn(sqlConn, csn, False)
            Dim CSNStr As String = ""
            For Each u In userinfos
                CSNStr &= u.CenterSN & ","
            Next
            ' Strips the trailing comma: centres 3 and 7 give "3,7," then "3,7", and the SQL ends
            ' with "(3,7)". With no user records the SQL ends with "in ()", which SQL Server
            ' rejects, so the catch returns Nothing.
            If CSNStr.Length > 0 Then CSNStr = Microsoft.VisualBasic.Left(CSNStr, CSNStr.Length - 1)
            sql &= "(" & CSNStr & ")"
            Dim tempResultList As New List(Of ClassTaxiDriverAckInfo)
            Dim dateList As New List(Of DateInMonth)
            ' Each DateInMonth entry supplies the StartDate and EndDate of one slot. The report
            ' rows follow dateList order, one row per entry.
            SplitDateByHour(startTime, endTime, dateList)
            Using r = SqlGetReader(sqlConn, sql, "GetAckInfoCountByCsnDateCallTypeHour")
                While r.Read
                    Dim ackinfo = GetFromReader(r, False)
                    If ackinfo IsNot Nothing Then
                        tempResultList.Add(ackinfo)
                    End If
                End While
            End Using
            Dim resultList As New List(Of ClassTaxiCallCountReportTotal)
            ' Assigning the enum values to Byte() relies on EnumAccessDeviceType having Byte as
            ' its underlying type. Every declared value, 所有 included, gets its own detail entry in
            ' each slot.
            Dim allVals As Byte() = [Enum].GetValues(GetType(EnumAccessDeviceType))
            For Each r In dateList
                Dim rt As New ClassTaxiCallCountReportTotal
                ' When the query found nothing, each slot still gets a row with zero counts for
                ' every source, so the result length always equals the number of slots.
                If tempResultList.Count > 0 Then
                    ' Both slot bounds are inclusive when rows are matched to a slot.
                    Dim dt = (From tai In tempResultList Where tai.createDate >= r.StartDate And tai.createDate <= r.EndDate).ToList
                    If dt IsNot Nothing Then
                        Dim detailsList As New List(Of ClassTaxiCallCountReport)
                        For Each v In allVals
                            Dim tv = CType(v, EnumAccessDeviceType)
                            ' The detail entry for 所有 counts only rows whose stored callSrc is 所有.
                            ' The slot total is kept separately in totalReport.
                            Dim detail = (From tai In dt Where tai.callSrc = tv).ToList
                            Dim rs As New ClassTaxiCallCountReport
                            With rs
                                .callCount = detail.Count
                                .callSrc = tv
                            End With
                            detailsList.Add(rs)
                        Next
                        With rt
                            .callDate = r.StartDate
                            .details = detailsList
                            ' totalReport counts every row in the slot regardless of source.
                            ' Example: a slot holding two rows of one source and one row of
                            ' another gets details of 2 and 1 and a total of 3.
                            .totalReport = New ClassTaxiCallCountReport With {.callCount = dt.Count, .callSrc = EnumAccessDeviceType.所有}
                            ' tag is copied unchanged into every row, so a caller that merges
                            ' several result lists can tell which request each row came from.
                            .tag = tag
                        End With
                        resultList.Add(rt)
                    Else
                        With rt
                            .callDate = r.StartDate
                            Dim detailsList As New List(Of ClassTaxiCallCountReport)
                            For Each v In allVals
                                Dim tv = CType(v, EnumAccessDeviceType)
                                Dim detail As New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = tv}
                                detailsList.Add(detail)
                            Next
                            .details = detailsList
                            .totalReport = New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = EnumAccessDeviceType.所有}
                            .tag = tag
                        End With
                        resultList.Add(rt)
                    End If
                Else
                    With rt
                        .callDate = r.StartDate
                        Dim detailsList As New List(Of ClassTaxiCallCountReport)
                        For Each v In allVals
                            Dim tv = CType(v, EnumAccessDeviceType)
                            Dim detail As New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = tv}
                            detailsList.Add(detail)
                        Next
                        .details = detailsList
                        .totalReport = New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = EnumAccessDeviceType.所有}
                        .tag = tag
                    End With
                    resultList.Add(rt)
                End If
            Next
            Return resultList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoCountByCsnDateCallTypeHour")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' 统计指定集团下的指定时间段指定类型的电召， 需要按天进行统计
    ''' </summary>
    ''' <param name="dbStr">数据库连接</param>
    ''' <param name="startTime">开始时间</param>
    ''' <param name="endTime">结束时间</param>
    ''' <param name="csn">指定的集团</param>
    ''' <returns>返回按日统计的结果</returns>
    ''' <remarks></remarks>
    Public Function GetAckInfoCountByCsnDateCallType(ByVal dbStr As String, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal tag As Object) As List(Of ClassTaxiCallCountReportTotal)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetAckInfoCountByCsnDateCallType(sqlConn, startTime, endTime, csn, tag)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoCountByCsnDateCallType")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same query and in-memory bucketing as GetAckInfoCountByCsnDateCallTypeHour, except that the
    ''' slots come from SplitDateByDay, so each row covers one day.
    ''' </summary>
    Public Function GetAckInfoCountByCsnDateCallType(ByVal sqlConn As SqlConnection, ByVal startTime As Date, ByVal endTime As Date, ByVal csn As Integer, ByVal tag As Object) As List(Of ClassTaxiCallCountReportTotal)
        Try

            Dim sql As String = "SELECT distinct     TaxiDriverAckInfo.*  FROM         _Grouping INNER JOIN " & _
                                  " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
                                  " TaxiDriverAckInfo ON Vehicle.TerminalID = SUBSTRING( TaxiDriverAckInfo.ackTid,LEN(TaxiDriverAckInfo.ackTid)-11,12)" & _
                                  " where  TaxiDriverAckInfo.createDate>='" & SqlDateText(startTime) & "' and TaxiDriverAckInfo.createDate<='" & SqlDateText(endTime) & _
                                  "'  and _Grouping.CenterSN in "
            Dim uman As New ClassUserInfoManager
            Dim userinfos = uman.GetAllUserinfoListInCentersn(sqlConn, csn, False)
            Dim CSNStr As String = ""
            For Each u In userinfos
                CSNStr &= u.CenterSN & ","
            Next
            ' Same trailing-comma trim as the hourly version, and an empty centre list likewise
            ' ends in an "in ()" error and a Nothing result.
            If CSNStr.Length > 0 Then CSNStr = Microsoft.VisualBasic.Left(CSNStr, CSNStr.Length - 1)
            sql &= "(" & CSNStr & ")"
            Dim tempResultList As New List(Of ClassTaxiDriverAckInfo)
            Dim dateList As New List(Of DateInMonth)
            ' Slot boundaries come from SplitDateByDay. Rows are counted into a slot when
            ' StartDate <= createDate <= EndDate.
            SplitDateByDay(startTime, endTime, dateList)
            Using r = SqlGetReader(sqlConn, sql, "GetAckInfoCountByCsnDateCallType")
                While r.Read
                    Dim ackinfo = GetFromReader(r, False)
                    If ackinfo IsNot Nothing Then
                        tempResultList.Add(ackinfo)
                    End If
                End While
            End Using
            Dim resultList As New List(Of ClassTaxiCallCountReportTotal)
            Dim allVals As Byte() = [Enum].GetValues(GetType(EnumAccessDeviceType))
            For Each r In dateList
                Dim rt As New ClassTaxiCallCountReportTotal
                If tempResultList.Count > 0 Then
                    Dim dt = (From tai In tempResultList Where tai.createDate >= r.StartDate And tai.createDate <= r.EndDate).ToList
                    If dt IsNot Nothing Then
                        Dim detailsList As New List(Of ClassTaxiCallCountReport)
                        For Each v In allVals
                            Dim tv = CType(v, EnumAccessDeviceType)
                            Dim detail = (From tai In dt Where tai.callSrc = tv).ToList
                            Dim rs As New ClassTaxiCallCountReport
                            With rs
                                .callCount = detail.Count
                                .callSrc = tv
                            End With
                            detailsList.Add(rs)
                        Next
                        With rt
                            .callDate = r.StartDate
                            .details = detailsList
                            .totalReport = New ClassTaxiCallCountReport With {.callCount = dt.Count, .callSrc = EnumAccessDeviceType.所有}
                            .tag = tag
                        End With
                        resultList.Add(rt)
                    Else
                        With rt
                            .callDate = r.StartDate
                            Dim detailsList As New List(Of ClassTaxiCallCountReport)
                            For Each v In allVals
                                Dim tv = CType(v, EnumAccessDeviceType)
                                Dim detail As New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = tv}
                                detailsList.Add(detail)
                            Next
                            .details = detailsList
                            .totalReport = New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = EnumAccessDeviceType.所有}
                            .tag = tag
                        End With
                        resultList.Add(rt)
                    End If
                Else
                    With rt
                        .callDate = r.StartDate
                        Dim detailsList As New List(Of ClassTaxiCallCountReport)
                        For Each v In allVals
                            Dim tv = CType(v, EnumAccessDeviceType)
                            Dim detail As New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = tv}
                            detailsList.Add(detail)
                        Next
                        .details = detailsList
                        .totalReport = New ClassTaxiCallCountReport With {.callCount = 0, .callSrc = EnumAccessDeviceType.所有}
                        .tag = tag
                    End With
                    resultList.Add(rt)
                End If
            Next
            Return resultList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAckInfoCountByCsnDateCallType")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1 when the connection cannot be opened. Otherwise the inner overload's result is
    ''' passed through.
    ''' </summary>
    Public Function DeleteFromTableTmpByCallID(ByVal dbStr As String, ByVal callID As Integer, ByVal _callPhone As String) As Integer
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return DeleteFromTableTmpByCallID(sqlconn, callID, _callPhone)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_DeleteFromTableTmpByCallID")
        End Try
        Return -1
    End Function

    Public Function DeleteFromTableTmpByCallID(ByVal sqlConn As SqlConnection, ByVal callID As Integer, ByVal _callPhone As String) As Integer
        Try
            ' Only this method trims the phone number before matching, so an argument of " 123 "
            ' deletes rows stored as "123".
            Dim strsql = "delete from TaxiDriverAckInfoTmp where callid=" & callID & " and callPhoneNum='" & Replace(Trim(_callPhone), "'", "''") & "'"
            ' Whatever SqlExecuteNonQuery returns is passed back unchanged. The method's own error
            ' path is the -1 below.
            Return SqlExecuteNonQuery(sqlConn, strsql)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_DeleteFromTableTmpByCallID")
        End Try
        Return -1
    End Function

    Public Function GetListFromTmp(ByVal dbStr As String) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListFromTmp(sqlconn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListFromTmp")
        End Try
        Return Nothing
    End Function

    Public Function GetListFromTmp(ByVal sqlConn As SqlConnection) As List(Of ClassTaxiDriverAckInfo)
        Try
            ' Reads the whole temp table with no filter or ordering.
            Dim sql As String = "select * from TaxiDriverAckInfoTmp"
            Using r = SqlGetReader(sqlConn, sql, "ClassTaxiDriverAckInfoManager_GetListFromTmp")
                Dim tlist As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    ' isTmp = True makes GetFromReader also read the oprState column, which this
                    ' table's rows provide.
                    Dim client = GetFromReader(r, True)
                    If client IsNot Nothing Then
                        tlist.Add(client)
                    End If
                End While
                Return tlist
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListFromTmp")
        End Try
        Return Nothing
    End Function

    Public Function GetListByAckVnoForVoice(ByVal dbStr As String, ByVal ackVno As String) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListByAckVnoForVoice(sqlconn, ackVno)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByAckVnoForVoice")
        End Try
        Return Nothing
    End Function

    Public Function GetListByAckVnoForVoice(ByVal sqlConn As SqlConnection, ByVal ackVno As String) As List(Of ClassTaxiDriverAckInfo)
        ' Links each ack to its voice call message on company, caller number and call id, then to
        ' the fee record. The fee record also has to match the ack's createDate exactly through
        ' oprDate, so a difference of even a fraction of a second excludes the row.
        Try : Dim sql As String = "SELECT     TaxiDriverAckInfo.*,TaxiFeiRecord.fei,   TaxiFeiRecord.passengerPayStatus, TaxiFeiRecord.driverPayStatus, TaxiFeiRecord.ID AS feiDbSn  " & _
            " FROM         TaxiDriverAckInfo INNER JOIN " & _
                      " TaxiVoiceCallMsg ON TaxiDriverAckInfo.companyID = TaxiVoiceCallMsg.companyID AND TaxiDriverAckInfo.callPhoneNum = TaxiVoiceCallMsg.callPhone AND   TaxiDriverAckInfo.callId = TaxiVoiceCallMsg.callID INNER JOIN " & _
                      " TaxiFeiRecord ON TaxiVoiceCallMsg.companyID = TaxiFeiRecord.companyId AND TaxiVoiceCallMsg.callID = TaxiFeiRecord.callID AND   TaxiVoiceCallMsg.callPhone = TaxiFeiRecord.callPhone " & _
                            " and  TaxiDriverAckInfo.createDate = TaxiFeiRecord.oprDate " & _
                            "  WHERE     (TaxiDriverAckInfo.ackVno = '" & Replace(ackVno, "'", "''") & "')"
            Using r = SqlGetReader(sqlConn, sql, "ClassTaxiDriverAckInfoManager_ GetListByAckVnoForVoice")
                Dim tlist As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    Dim client = GetFromReader(r, False)
                    If client IsNot Nothing Then
                        ' This query selects no addresses, so both address fields are set to empty
                        ' strings.
                        client.destAddr = ""
                        client.depAddr = ""
                        ' A NULL in any of the four fee columns makes the conversion throw, and
                        ' the catch then returns Nothing for the whole call instead of a partial
                        ' list.
                        client.driverPayStatus = CType(CByte(r("driverPayStatus")), EnumPayStatus)
                        client.passengerPayStatus = CType(CByte(r("passengerPayStatus")), EnumPayStatus)
                        client.fei = CDec(r("fei"))
                        client.feiDbSn = CInt(r("feiDbSn"))
                        tlist.Add(client)
                    End If
                End While
                Return tlist
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_ GetListByAckVnoForVoice")
        End Try
        Return Nothing
    End Function

    Public Function GetListByAckVnoForApp(ByVal dbStr As String, ByVal ackVno As String) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListByAckVnoForApp(sqlconn, ackVno)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByAckVnoForApp")
        End Try
        Return Nothing
    End Function

    Public Function GetListByAckVnoForApp(ByVal sqlConn As SqlConnection, ByVal ackVno As String) As List(Of ClassTaxiDriverAckInfo)
        ' Same shape as GetListByAckVnoForVoice but joins taxiCallMsg for the addresses and
        ' matches the fee record on ackTid = TID. DATEDIFF(minute, a, b) < 1 holds when b's minute
        ' is not later than a's. Example: ack at 10:05:30 and message at 10:05:59 give 0 and pass;
        ' a message at 10:06:01 gives 1 and fails; a message at 09:50 gives -15 and passes.
        Try : Dim sql As String = " SELECT     TaxiDriverAckInfo.*, taxiCallMsg.depAddr,   taxiCallMsg.destAddr, TaxiFeiRecord.fei, TaxiFeiRecord.passengerPayStatus, TaxiFeiRecord.driverPayStatus, TaxiFeiRecord.id as feiDbSn  " & _
            " FROM         TaxiDriverAckInfo INNER JOIN " & _
                             "          taxiCallMsg ON TaxiDriverAckInfo.callId = taxiCallMsg.callID AND TaxiDriverAckInfo.companyID = taxiCallMsg.companyId AND  " & _
                             "                      TaxiDriverAckInfo.callPhoneNum = taxiCallMsg.callPhone INNER JOIN  " & _
                             "                      TaxiFeiRecord ON taxiCallMsg.callID = TaxiFeiRecord.callId AND taxiCallMsg.companyId = TaxiFeiRecord.companyId AND " & _
                             "                      TaxiDriverAckInfo.ackTid = TaxiFeiRecord.TID  and  TaxiDriverAckInfo.createDate = TaxiFeiRecord.oprDate " & _
                             " WHERE     (TaxiDriverAckInfo.ackVno = '" & Replace(ackVno, "'", "''") & "') and (DATEDIFF(minute, TaxiDriverAckInfo.createDate,taxiCallMsg.createDate ) <1)  " & _
                             " AND (DATEDIFF(minute, taxiCallMsg.createDate,TaxiFeiRecord.oprDate ) <1)"
            Using r = SqlGetReader(sqlConn, sql, "ClassTaxiDriverAckInfoManager_ GetListByAckVnoForApp")
                Dim tlist As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    Dim client = GetFromReader(r, False)
                    If client IsNot Nothing Then
                        ' Unlike the voice variant, the addresses come from taxiCallMsg. A NULL
                        ' address makes CStr throw, and the whole call returns Nothing.
                        client.destAddr = CStr(r("destAddr"))
                        client.depAddr = CStr(r("depAddr"))
                        client.driverPayStatus = CType(CByte(r("driverPayStatus")), EnumPayStatus)
                        client.passengerPayStatus = CType(CByte(r("passengerPayStatus")), EnumPayStatus)
                        client.fei = CDec(r("fei"))
                        client.feiDbSn = CInt(r("feiDbSn"))
                        tlist.Add(client)
                    End If
                End While
                Return tlist
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_ GetListByAckVnoForApp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 根据指定的vno  获取ackinfo列表
    ''' </summary>
    ''' <param name="dbStr"></param>
    ''' <param name="vnoList"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListByAckVnos(ByVal dbStr As String, ByVal vnoList As String, ByVal startTime As Date, ByVal endTime As Date, ByVal payStatus As EnumPayStatus) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListByAckVnos(sqlconn, vnoList, startTime, endTime, payStatus)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListByAckVnos")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns fee-joined acks for several vehicle numbers within an inclusive date range,
    ''' optionally limited to one driver pay status.
    ''' </summary>
    Public Function GetListByAckVnos(ByVal sqlConn As SqlConnection, ByVal vnoList As String, ByVal startTime As Date, ByVal endTime As Date, ByVal payStatus As EnumPayStatus) As List(Of ClassTaxiDriverAckInfo)
        Try
            ' The text returned by GetSQLStatementsSplitWithComma(vnoList) is placed directly
            ' inside IN (...). The fee join requires TID, company, call id, caller number and
            ' timestamp to match, and the two DATEDIFF conditions work as in
            ' GetListByAckVnoForApp.
            Dim sql As String = " SELECT     TaxiDriverAckInfo.*, taxiCallMsg.depAddr,  " & _
                              " taxiCallMsg.destAddr, TaxiFeiRecord.fei, TaxiFeiRecord.passengerPayStatus, TaxiFeiRecord.driverPayStatus, TaxiFeiRecord.id as feiDbSn  " & _
            " FROM         TaxiDriverAckInfo INNER JOIN " & _
                          "                   taxiCallMsg ON TaxiDriverAckInfo.callId = taxiCallMsg.callID AND TaxiDriverAckInfo.companyID = taxiCallMsg.companyId AND  " & _
                          "                      TaxiDriverAckInfo.callPhoneNum = taxiCallMsg.callPhone INNER JOIN " & _
                             "       TaxiFeiRecord ON TaxiDriverAckInfo.ackTid = TaxiFeiRecord.TID AND TaxiDriverAckInfo.companyID = TaxiFeiRecord.companyId AND   TaxiDriverAckInfo.callId = TaxiFeiRecord.callId And TaxiDriverAckInfo.callPhoneNum = TaxiFeiRecord.callPhone" & _
                            " And  TaxiDriverAckInfo.createDate = TaxiFeiRecord.oprDate " & _
                            " WHERE     TaxiDriverAckInfo.ackVno in (" & GetSQLStatementsSplitWithComma(vnoList) & ") and TaxiDriverAckInfo.createDate>='" & SqlDateText(startTime) & "' and TaxiDriverAckInfo.createDate<='" & SqlDateText(endTime) & "' AND " & _
                        "  (DATEDIFF(minute, TaxiDriverAckInfo.createDate,taxiCallMsg.createDate ) <1)   AND (DATEDIFF(minute, taxiCallMsg.createDate,TaxiFeiRecord.oprDate ) <1)"
            ' 所有状态 leaves the status unfiltered. Any other value restricts driverPayStatus, not
            ' passengerPayStatus, to the enum's numeric code.
            If payStatus <> EnumPayStatus.所有状态 Then
                sql &= " and TaxiFeiRecord.driverPayStatus=" & CType(payStatus, Byte)
            End If
            Using r = SqlGetReader(sqlConn, sql, "ClassTaxiDriverAckInfoManager_GetListByAckVnos")
                Dim tlist As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    ' Each row is converted and extended with addresses and fee fields as in
                    ' GetListByAckVnoForApp, so a NULL in those columns turns the whole result
                    ' into Nothing.
                    Dim client = GetFromReader(r, False)
                    If client IsNot Nothing Then
                        client.destAddr = CStr(r("destAddr"))
                        client.depAddr = CStr(r("depAddr"))
                        client.driverPayStatus = CType(CByte(r("driverPayStatus")), EnumPayStatus)
                        client.passengerPayStatus = CType(CByte(r("passengerPayStatus")), EnumPayStatus)
                        client.fei = CDec(r("fei"))
                        client.feiDbSn = CInt(r("feiDbSn"))
                        tlist.Add(client)
                    End If
                End While
                Return tlist
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListByAckVnos")
        End Try
        Return Nothing
    End Function

    Public Function GetReportByVnosPayStatus(ByVal dbStr As String, ByVal vnoListStr As String, ByVal startTime As Date, ByVal endTime As Date, ByVal payStatus As EnumPayStatus) As List(Of ClassTaxiDriverAckInfoReport)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetReportByVnosPayStatus(sqlconn, vnoListStr, startTime, endTime, payStatus)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetReportByVnosPayStatus")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one report per vehicle number in vnoListStr, each splitting that vehicle's fee-joined
    ''' acks into pay-status buckets with fee totals. It depends on GetListByAckVnos returning rows
    ''' whose ackVno matches the split strings exactly.
    ''' </summary>
    Public Function GetReportByVnosPayStatus(ByVal sqlConn As SqlConnection, ByVal vnoListStr As String, ByVal startTime As Date, ByVal endTime As Date, ByVal payStatus As EnumPayStatus) As List(Of ClassTaxiDriverAckInfoReport)
        Try
            ' The payStatus filter is already applied here. When a specific status is passed, only
            ' that bucket can be non-empty below, and allStatus equals it.
            Dim ackInfoList = GetListByAckVnos(sqlConn, vnoListStr, startTime, endTime, payStatus)
            Dim tlist As New List(Of ClassTaxiDriverAckInfoReport)
            ' Splitting on commas drops empty entries: "A,,B," gives A and B. Spaces are kept, so
            ' " B" matches no ackVno "B" and its report stays empty.
            Dim vnos = vnoListStr.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries).ToList
            For Each vno In vnos
                Dim report As New ClassTaxiDriverAckInfoReport
                With report
                    .vno = vno
                End With
                tlist.Add(report)
            Next
            ' A failed query returns Nothing, and the reports built above are discarded rather
            ' than returned empty.
            If ackInfoList Is Nothing Then
                Return Nothing
            End If
            For Each vno In vnos
                ' (0) takes the first report with this vno. With a duplicate number such as "A,A",
                ' two reports exist, and only the first gets buckets filled while the second keeps
                ' just its vno.
                Dim rt = (From r In tlist Where r.vno = vno).ToList()(0)
                Dim akinfolist = (From ackInfo In ackInfoList Where ackInfo.ackVno = vno).ToList()
                If akinfolist IsNot Nothing Then
                    With rt
                        ' Each bucket filters by driverPayStatus. allStatus takes every ack for
                        ' the vno, so its totalFei is the sum over all buckets that the query
                        ' allowed.
                        .notPay = GetAckinfoReportSub(akinfolist, EnumPayStatus.未结款)
                        .payed = GetAckinfoReportSub(akinfolist, EnumPayStatus.已结款)
                        .tradeReviewed = GetAckinfoReportSub(akinfolist, EnumPayStatus.已审核)
                        .tradeReviewing = GetAckinfoReportSub(akinfolist, EnumPayStatus.审核中)
                        .allStatus = GetAckinfoReportSub(akinfolist, EnumPayStatus.所有状态)
                    End With

                End If

            Next
            Return tlist
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetReportByVnosPayStatus")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one bucket: the list of acks with the requested driver pay status and the sum of
    ''' their fei. 所有状态 means no filtering.
    ''' </summary>
    Private Function GetAckinfoReportSub(ByVal ackInfoListByVno As List(Of ClassTaxiDriverAckInfo), ByVal payStatus As EnumPayStatus) As ClassTaxiDriverAckInfoReportSub
        Dim reportSub As New ClassTaxiDriverAckInfoReportSub
        If payStatus = EnumPayStatus.所有状态 Then
            ' The caller's list object itself is stored, not a copy, so allStatus shares the list
            ' that GetReportByVnosPayStatus filtered for this vno.
            reportSub.ackInfoList = ackInfoListByVno
            ' Sum over an empty sequence is 0, so a vehicle without acks gets a total of 0 rather
            ' than an error.
            reportSub.totalFei = (From dackinfo In reportSub.ackInfoList Select dackinfo.fei).Sum
            Return reportSub
        Else
            reportSub.ackInfoList = (From dackinfo In ackInfoListByVno Where dackinfo.driverPayStatus = payStatus).ToList
            reportSub.totalFei = (From dackinfo In reportSub.ackInfoList Select dackinfo.fei).Sum
            Return reportSub
        End If

    End Function

    Public Function GetListByTidDate(ByVal dbStr As String, ByVal tid As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiDriverAckInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetListByTidDate(sqlconn, tid, startTime, endTime)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListByTidDate")
        End Try
        Return Nothing
    End Function

    Public Function GetListByTidDate(ByVal sqlConn As SqlConnection, ByVal tid As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiDriverAckInfo)
        Try
            ' Both date bounds are strict here, unlike the >= and <= used elsewhere, so acks
            ' created exactly at startTime or endTime are left out.
            Dim sql As String = "select * from TaxiDriverAckInfo where ackTid='" & Replace(tid, "'", "''") & "' and createDate>'" & SqlDateText(startTime) & "' and createDate<'" & SqlDateText(endTime) & "'"
            Using r = SqlGetReader(sqlConn, sql, "ClassTaxiDriverAckInfoManager_GetListByTidDate")
                Dim tlist As New List(Of ClassTaxiDriverAckInfo)
                While r.Read
                    Dim client = GetFromReader(r, False)
                    If client IsNot Nothing Then
                        tlist.Add(client)
                    End If
                End While
                Return tlist
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetListByTidDate")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps one reader row to a ClassTaxiDriverAckInfo. Any conversion failure, such as a NULL
    ''' column or a value out of range, is logged and returns Nothing, which the list-building
    ''' callers skip.
    ''' </summary>
    Public Function GetFromReader(ByVal r As SqlDataReader, ByVal isTmp As Boolean) As ClassTaxiDriverAckInfo
        Try
            Dim ackinfo As New ClassTaxiDriverAckInfo
            With ackinfo
                .ackDriverPhone = CStr(r("ackDriverPhone"))
                .ackTid = CStr(r("ackTid"))
                .ackVno = CStr(r("ackVno"))
                ' CUShort throws for a callId outside 0..65535, so such rows become Nothing.
                .callId = CUShort(r("callId"))
                .companyID = CStr(r("companyID"))
                .createDate = CDate(r("createDate"))
                .sn = CInt(r("sn"))
                .callPhoneNum = CStr(r("callPhoneNum"))
                .callSrc = CType(CByte(r("callSrc")), EnumAccessDeviceType)
                .ackLng = CDbl(r("ackLng"))
                .ackLat = CDbl(r("ackLat"))
                ' Only the temp table query passes True. Asking a reader for a column its query
                ' did not return throws, which would turn every row into Nothing.
                If isTmp Then
                    .oprState = CType(CByte(r("oprState")), EnumDatabaseOprState)
                End If
            End With
            Return ackinfo
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_GetFromReader")
        End Try
        Return Nothing
    End Function

    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTaxiDriverAckInfo) As Integer
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return Insert(sqlconn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Writes a new ack row and returns SqlExecuteNonQuery's result, or -1 after a logged error.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassTaxiDriverAckInfo) As Integer
        Try
            With t
                ' createDate is set from Now at insert time, and t.createDate is ignored. sn and
                ' oprState are not written by this statement.
                Dim sql As String = "INSERT INTO TaxiDriverAckInfo (ackTid, ackVno, ackDriverPhone, callId, " & _
                    "companyID, createDate, callPhoneNum, callSrc, ackLng, ackLat)VALUES ('" & _
                    Replace(.ackTid, "'", "''") & "','" & Replace(.ackVno, "'", "''") & "','" & Replace(.ackDriverPhone, "'", "''") & "'," & .callId & _
                    ",'" & Replace(.companyID, "'", "''") & "','" & SqlDateText(Now) & "', '" & Replace(.callPhoneNum, "'", "''") & "'," & CByte(.callSrc) & _
                    "," & .ackLng & "," & .ackLat & ")"
                Return SqlExecuteNonQuery(sqlConn, sql)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfoManager_Insert")
        End Try
        Return -1
    End Function


End Class
