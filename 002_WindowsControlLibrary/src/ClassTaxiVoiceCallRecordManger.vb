Imports System.Data.SqlClient
Imports System.Text


''' <summary>
''' Loads taxi voice call records joined with their SMS acknowledgements from SQL Server and turns
''' each row into a ClassTaxiVoiceCallRecord. Each query comes as a pair of overloads. The one
''' taking a connection string opens and disposes a SqlConnection and hands off to the one taking an
''' open connection. That overload builds the SQL text by concatenation, reads rows through
''' SqlGetReader and maps each with GetClassFromReader or GetClassFromReaderForCallMsg. String
''' values pass through SqlText and dates through SqlDateText before being embedded. Any exception
''' is logged as critical and gives Nothing, while a query that matches no rows gives an empty list,
''' and rows whose mapping fails are dropped.
''' </summary>
Public Class ClassTaxiVoiceCallRecordManger

    ''' <summary>
    ''' 获得创建时间 在指定间隔之内, 行驶证号码 或者 车牌号 在指定列表中的 ack 		
    ''' </summary>
    Public Function GetRecordListByDateAckDriverTidList(ByVal dbStr As String, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal tidList As String, ByRef sqlCmd As String, Optional ByVal hasVoiceData As Boolean = True) As List(Of ClassTaxiVoiceCallRecord)
        Try
            ' The Using block disposes the connection even on the early Return, so the caller
            ' never holds it, and the returned list has already been fully read.
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetRecordListByDateAckDriverTidList(sqlConn, st, et, csn, tidList, sqlCmd, hasVoiceData)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateAckDriverTidList")
        End Try

        ' Reached when opening the connection throws. The inner overload catches its own errors
        ' and also returns Nothing, so callers cannot tell the two failures apart.
        Return Nothing
    End Function
    ''' <summary>
    ''' 获得创建时间 在指定间隔之内, 行驶证号码 或者 车牌号 在指定列表中的 ack 		
    ''' </summary>
    Public Function GetRecordListByDateAckDriverTidList(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal tidListStr As String, ByRef sqlCmd As String, Optional ByVal hasVoiceData As Boolean = True) As List(Of ClassTaxiVoiceCallRecord)
        Dim sql As String
        Dim [myclass] As Voice.ClassTaxiCompanyInfo
        Try
            Dim myClassMgr As New Voice.ClassTaxiCompanyInfoManager

            ' Looks up the company tied to center csn. If none is found, the query below is
            ' limited by CenterSN only, with no companyID filter.
            [myclass] = myClassMgr.GetClassByCentersn(sqlConn, csn)


            ' Each comma-separated entry becomes one LIKE term, and the terms are OR-ed together.
            ' A null tidListStr throws here, which is caught and gives Nothing. An empty string
            ' still splits into one empty entry, producing like'%%', so the only thing filtered
            ' out is a null ackTid.
            Dim strs As String() = tidListStr.Split(",")
            Dim s = New StringBuilder
            s.Append("(")
            For Each x As String In strs
                ' Entries match as substrings, not exactly: '123' also matches '91234'. Entries
                ' are not trimmed, so a space after a comma becomes part of the pattern.
                s.Append(" TaxiCallAckSms.ackTid like'%" & SqlText(x) & "%' or ")
            Next
            ' Split always yields at least one entry, so this branch always runs. It drops the
            ' trailing 'or ' (3 characters) and closes the group. Example: 'A,B' gives '(
            ' TaxiCallAckSms.ackTid like'%A%' or  TaxiCallAckSms.ackTid like'%B%' )'.
            If s.Length > 1 Then
                s.Remove(s.Length - 3, 3)
                s.Append(")")
            End If
            Dim tidListSqlStr = s.ToString
            ' The string is never empty here, so the AND clause is always added.
            If tidListSqlStr.Length > 0 Then tidListSqlStr = " and " + s.ToString

            ' Because of the inner joins, a call is returned only if an acknowledgement's ackTid,
            ' in its last 12 characters, equals the TerminalID of a vehicle grouped under center
            ' csn. A call acknowledged several times yields one row per acknowledgement. Both date
            ' bounds are exclusive.
            sql = "SELECT     TaxiVoiceCallMsg.sn, TaxiVoiceCallMsg.callPhone, TaxiVoiceCallMsg.callID, TaxiVoiceCallMsg.callDate, " & _
                " TaxiVoiceCallMsg.callData, TaxiVoiceCallMsg.callResult, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
                " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName , TaxiCallAckSms.ackAddr, TaxiCallAckSms.createDate as ackDate," & _
                " TaxiVoiceCallMsg.createDate, TaxiVoiceCallMsg.callSrc, TaxiVoiceCallMsg.callChannel, TaxiVoiceCallMsg.companyID, " & _
                " TaxiCallAckSms.result  " & _
                "FROM   Vehicle INNER JOIN " & _
                " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                " TaxiVoiceCallMsg INNER JOIN " & _
                " TaxiCallAckSms ON TaxiVoiceCallMsg.callID = TaxiCallAckSms.callId AND TaxiVoiceCallMsg.callPhone = TaxiCallAckSms.callPhone ON  " & _
                " Vehicle.TerminalID =right( TaxiCallAckSms.ackTid,12)  " & _
                "where TaxiVoiceCallMsg.callDate>'" & SqlDateText(st) & "' and TaxiVoiceCallMsg.callDate<'" & SqlDateText(et) & "'  " & tidListSqlStr & _
                "  and (_Grouping.CenterSN = " & csn & ") "
            ' The companyID match is added only when a company record was found for the center,
            ' with any quote in it doubled by SqlText.
            If [myclass] IsNot Nothing Then
                sql = sql & " and TaxiVoiceCallMsg.companyID='" & SqlText([myclass].companyID) & "'"
            End If

            sql = sql + " order by TaxiVoiceCallMsg.callDate desc"


            ' The Using closes the reader once the list is returned, so the caller's open
            ' connection can run further commands.
            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetRecordListByDateAckDriverTidList")
                ' sqlCmd is set only after the reader has opened, so if the query fails the
                ' caller's variable keeps its previous value.
                sqlCmd = sql
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    ' With hasVoiceData False, callData is still selected by the SQL but is not
                    ' copied into the record.
                    Dim r = GetClassFromReader(sqlrdr, hasVoiceData)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While
                Return result
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateAckDriverTidList")
        End Try

        ' Returned when the company lookup, the query or the reading throws; an empty list instead
        ' means the query ran and matched nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens its own connection for a single call. Errors are logged under the
    ''' ClassTaxiCallMsgManager_ prefix, not this class's name.
    ''' </summary>
    Public Function GetCallListByCompanyidTidlist(ByVal dbStr As String, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal companyID As String, ByVal tidListStr As String) As List(Of ClassTaxiVoiceCallRecord)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetCallListByCompanyidTidlist(sqlConn, startTime, endTime, companyID, tidListStr)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_ " & "GetCallListByCompanyidTidlist")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Differs from the center-based queries in four ways. It reads from taxiCallMsg and filters by
    ''' company ID instead of center. It joins acknowledgements on companyId as well as callID and
    ''' callPhone. Its date bounds are inclusive at both ends.
    ''' </summary>
    Public Function GetCallListByCompanyidTidlist(ByVal sqlConn As SqlClient.SqlConnection, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal companyID As String, ByVal tidListStr As String) As List(Of ClassTaxiVoiceCallRecord)
        Dim sql As String

        Try
            ' Same OR-ed LIKE construction as in GetRecordListByDateAckDriverTidList: 'A,B'
            ' becomes two substring terms joined by or, and an empty string yields like'%%'.
            Dim strs As String() = tidListStr.Split(",")
            Dim s = New StringBuilder
            s.Append("(")
            For Each x As String In strs
                s.Append(" TaxiCallAckSms.ackTid like'%" & SqlText(x) & "%' or ")
            Next
            If s.Length > 1 Then
                s.Remove(s.Length - 3, 3)
                s.Append(")")
            End If
            Dim tidListSqlStr = s.ToString
            If tidListSqlStr.Length > 0 Then tidListSqlStr = " and " + s.ToString

            ' GetClassFromReaderForCallMsg reads sn, callID, callPhone, callDate, createDate,
            ' callSrc and companyID by name. Because the listed acknowledgement columns do not
            ' include them, they have to come from taxiCallMsg.*.
            sql = "SELECT     taxiCallMsg.*, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
                " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName , TaxiCallAckSms.ackAddr, TaxiCallAckSms.createDate as ackDate,  " & _
                " TaxiCallAckSms.result FROM         taxiCallMsg INNER JOIN " & _
                " TaxiCallAckSms ON taxiCallMsg.callID = TaxiCallAckSms.callId AND taxiCallMsg.callPhone = TaxiCallAckSms.callPhone AND  " & _
                " taxiCallMsg.companyId = TaxiCallAckSms.companyID " & _
                " WHERE     (taxiCallMsg.callDate >='" & SqlDateText(startTime) & "' and taxiCallMsg.callDate <='" & SqlDateText(endTime) & "') and taxiCallMsg.companyId ='" & SqlText(companyID) & "'  " & tidListSqlStr & _
                "   order by TaxiCallAckSms.createDate desc "


            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetCallListByCompanyidTidlist")
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    ' Passing False means voice bytes are never loaded by this query.
                    Dim r = GetClassFromReaderForCallMsg(sqlrdr, False)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While

                '按拨打时间排序
                result.Sort(Function(c1, c2) c2.callDate.CompareTo(c1.callDate))

                Return result
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_ " & "GetCallListByCompanyidTidlist")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a row from the taxiCallMsg query. The acknowledgement text columns use CStr, so a
    ''' DBNull in any of them throws InvalidCastException. The record is then Nothing and the caller
    ''' skips the row, whereas GetClassFromReader would keep it with empty strings.
    ''' </summary>
    Public Function GetClassFromReaderForCallMsg(ByVal r As SqlDataReader, Optional ByVal hasVoiceData As Boolean = True) As ClassTaxiVoiceCallRecord
        Try
            Dim [myClass] = New ClassTaxiVoiceCallRecord

            With [myClass]
                .AckDate = CDate(r("AckDate"))
                .ackAddr = CStr(r("ackAddr"))
                .ackDriverPhone = CStr(r("ackDriverPhone"))
                .ackTid = CStr(r("ackTid"))
                .ackVno = CStr(r("ackVno"))
                ' callChannel and callResult are not read from the row here; they are fixed at 0
                ' and False.
                .callChannel = 0
                If hasVoiceData Then
                    .callData = CType(r("callData"), Byte())
                End If
                .callDate = CDate(r("callDate"))
                ' CUShort throws OverflowException for a callId outside 0 to 65535, which also
                ' drops the row.
                .callId = CUShort(r("callId"))
                .callPhone = CStr(r("callPhone"))
                .callResult = False
                .callSrc = CType(r("callSrc"), EnumAccessDeviceType)
                .companyID = CStr(r("companyID"))
                .companyName = CStr(r("companyName"))
                .createDate = CDate(r("createDate"))
                .result = CType(r("result"), Voice.EnumVoiceCmdResult)
                .sendSms = CStr(r("sendSms"))
                .sn = CInt(r("sn"))
                .callSrc = CType(r("callSrc"), EnumAccessDeviceType)

            End With
            Return [myClass]
        Catch ex As Exception
            ' The error is logged once per failing row, so a result with many bad rows writes one
            ' entry for each.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceCallRecordManger_GetClassFromReader")
        End Try
        Return Nothing
    End Function

    Public Function GetRecordListByDateAckDriverVno(ByVal dbStr As String, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal vno As String) As List(Of ClassTaxiVoiceCallRecord)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetRecordListByDateAckDriverVno(sqlConn, st, et, csn, vno)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateAckDriverVno")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches vehicle numbers by substring after trimming vno. An empty or blank vno gives like
    ''' '%%' and returns every acknowledged call in the range for the center.
    ''' </summary>
    Public Function GetRecordListByDateAckDriverVno(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal vno As String) As List(Of ClassTaxiVoiceCallRecord)
        Dim sql As String
        Try
            ' Rows are sorted by vehicle number ascending, then newest call first within each
            ' vehicle. The joins and exclusive date bounds are the same as in the other center
            ' queries.
            sql = "    SELECT     TaxiVoiceCallMsg.sn, TaxiVoiceCallMsg.callPhone, TaxiVoiceCallMsg.callID, TaxiVoiceCallMsg.callDate, " & _
 " TaxiVoiceCallMsg.callData, TaxiVoiceCallMsg.callResult, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
 " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName , TaxiCallAckSms.ackAddr, TaxiCallAckSms.createDate as ackDate," & _
 " TaxiVoiceCallMsg.createDate, TaxiVoiceCallMsg.callSrc, TaxiVoiceCallMsg.callChannel, TaxiVoiceCallMsg.companyID, " & _
 " TaxiCallAckSms.result  " & _
 "FROM   Vehicle INNER JOIN " & _
 " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
 " TaxiVoiceCallMsg INNER JOIN " & _
 " TaxiCallAckSms ON TaxiVoiceCallMsg.callID = TaxiCallAckSms.callId AND TaxiVoiceCallMsg.callPhone = TaxiCallAckSms.callPhone ON  " & _
 " Vehicle.TerminalID =right( TaxiCallAckSms.ackTid,12)  " & _
 "where TaxiVoiceCallMsg.callDate>'" & SqlDateText(st) & "' and TaxiVoiceCallMsg.callDate<'" & SqlDateText(et) & "' and TaxiCallAckSms.ackVno like '%" & SqlText(Trim(vno)) & "%' " & _
 " and (_Grouping.CenterSN = " & csn & ") order by TaxiCallAckSms.ackVno asc,TaxiVoiceCallMsg.callDate desc"

            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetRecordListByDateAckDriverVno")
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    ' Always loads voice bytes, so every recording in the result is held in memory
                    ' at once.
                    Dim r = GetClassFromReader(sqlrdr, True)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While
                Return result
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateAckDriverVno")
        End Try

        Return Nothing
    End Function


    Public Function GetRecordListByDateCallPhone(ByVal dbStr As String, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal callPhone As String) As List(Of ClassTaxiVoiceCallRecord)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetRecordListByDateCallPhone(sqlConn, st, et, csn, callPhone)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateCallPhone")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Filters by caller phone substring after trimming. The SQL has no ORDER BY, so row order is
    ''' whatever SQL Server returns.
    ''' </summary>
    Public Function GetRecordListByDateCallPhone(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal callPhone As String) As List(Of ClassTaxiVoiceCallRecord)

        Dim sql As String
        Try
            sql = "    SELECT     TaxiVoiceCallMsg.sn, TaxiVoiceCallMsg.callPhone, TaxiVoiceCallMsg.callID, TaxiVoiceCallMsg.callDate, " & _
 " TaxiVoiceCallMsg.callData, TaxiVoiceCallMsg.callResult, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
 " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName, TaxiCallAckSms.ackAddr, TaxiCallAckSms.createDate as ackDate," & _
 " TaxiVoiceCallMsg.createDate, TaxiVoiceCallMsg.callSrc, TaxiVoiceCallMsg.callChannel, TaxiVoiceCallMsg.companyID, " & _
 " TaxiCallAckSms.result   " & _
 "FROM   Vehicle INNER JOIN " & _
 " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
 " TaxiVoiceCallMsg INNER JOIN " & _
 " TaxiCallAckSms ON TaxiVoiceCallMsg.callID = TaxiCallAckSms.callId AND TaxiVoiceCallMsg.callPhone = TaxiCallAckSms.callPhone ON  " & _
 " Vehicle.TerminalID =right( TaxiCallAckSms.ackTid,12)  " & _
 "where TaxiVoiceCallMsg.callDate>'" & SqlDateText(st) & "' and TaxiVoiceCallMsg.callDate<'" & SqlDateText(et) & "' and TaxiVoiceCallMsg.callPhone like '%" & SqlText(Trim(callPhone)) & "%' and (_Grouping.CenterSN = " & csn & ")"

            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetRecordListByDateCallPhone")
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    Dim r = GetClassFromReader(sqlrdr, True)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While
                Return result
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDateCallPhone")
        End Try

        Return Nothing
    End Function


    Public Function GetRecordListByDate(ByVal dbStr As String, ByVal st As Date, ByVal et As Date, ByVal csn As Integer) As List(Of ClassTaxiVoiceCallRecord)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetRecordListByDate(sqlConn, st, et, csn)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDate")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all acknowledged calls of center csn strictly between st and et, with voice data and
    ''' no ORDER BY.
    ''' </summary>
    Public Function GetRecordListByDate(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, ByVal csn As Integer) As List(Of ClassTaxiVoiceCallRecord)
        Dim sql As String
        Try
            sql = "    SELECT     TaxiVoiceCallMsg.sn, TaxiVoiceCallMsg.callPhone, TaxiVoiceCallMsg.callID, TaxiVoiceCallMsg.callDate, " & _
                " TaxiVoiceCallMsg.callData, TaxiVoiceCallMsg.callResult, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
                " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName, TaxiCallAckSms.ackAddr , TaxiCallAckSms.createDate as ackDate," & _
                " TaxiVoiceCallMsg.createDate, TaxiVoiceCallMsg.callSrc, TaxiVoiceCallMsg.callChannel, TaxiVoiceCallMsg.companyID, " & _
                " TaxiCallAckSms.result  " & _
                "FROM   Vehicle INNER JOIN " & _
                " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                " TaxiVoiceCallMsg INNER JOIN " & _
                " TaxiCallAckSms ON TaxiVoiceCallMsg.callID = TaxiCallAckSms.callId AND TaxiVoiceCallMsg.callPhone = TaxiCallAckSms.callPhone ON  " & _
                " Vehicle.TerminalID =right( TaxiCallAckSms.ackTid,12)  " & _
                "where callDate>'" & SqlDateText(st) & "' and callDate<'" & SqlDateText(et) & "' and (_Grouping.CenterSN = " & csn & ")"

            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetRecordListByDate")
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    Dim r = GetClassFromReader(sqlrdr, True)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While
                Return result
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDate")
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' sqlCmd is passed by reference, so the SQL text built by the inner overload reaches this
    ''' method's caller.
    ''' </summary>
    Public Function GetRecordListByDateByTid(ByVal dbStr As String, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal tid As String, ByRef sqlCmd As String) As List(Of ClassTaxiVoiceCallRecord)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetRecordListByDateByTid(sqlConn, st, et, csn, tid, sqlCmd)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDate")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The single tid is matched as a substring anywhere in ackTid, not exactly. The full SQL text
    ''' is returned through sqlCmd once the reader opens.
    ''' </summary>
    Public Function GetRecordListByDateByTid(ByVal sqlConn As SqlClient.SqlConnection, ByVal st As Date, ByVal et As Date, ByVal csn As Integer, ByVal tid As String, ByRef sqlCmd As String) As List(Of ClassTaxiVoiceCallRecord)
        Dim sql As String
        Try
            sql = "    SELECT     TaxiVoiceCallMsg.sn, TaxiVoiceCallMsg.callPhone, TaxiVoiceCallMsg.callID, TaxiVoiceCallMsg.callDate, " & _
                " TaxiVoiceCallMsg.callData, TaxiVoiceCallMsg.callResult, TaxiCallAckSms.ackVno, TaxiCallAckSms.ackDriverPhone, TaxiCallAckSms.sendSms,  " & _
                " TaxiCallAckSms.ackTid, TaxiCallAckSms.companyName, TaxiCallAckSms.ackAddr , TaxiCallAckSms.createDate as ackDate," & _
                " TaxiVoiceCallMsg.createDate, TaxiVoiceCallMsg.callSrc, TaxiVoiceCallMsg.callChannel, TaxiVoiceCallMsg.companyID, " & _
                " TaxiCallAckSms.result  " & _
                "FROM   Vehicle INNER JOIN " & _
                " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                " TaxiVoiceCallMsg INNER JOIN " & _
                " TaxiCallAckSms ON TaxiVoiceCallMsg.callID = TaxiCallAckSms.callId AND TaxiVoiceCallMsg.callPhone = TaxiCallAckSms.callPhone ON  " & _
                " Vehicle.TerminalID =right( TaxiCallAckSms.ackTid,12)  " & _
                "where callDate>'" & SqlDateText(st) & "' and callDate<'" & SqlDateText(et) & "' and (_Grouping.CenterSN = " & csn & ")" & _
                " and TaxiCallAckSms.ackTid like '%" & SqlText(tid) & "%'"

            ' This method logs and labels its query as GetRecordListByDate, so its log entries
            ' share that name with GetRecordListByDate.
            Using sqlrdr = SqlGetReader(sqlConn, sql, "GetRecordListByDate")
                sqlCmd = sql
                Dim result = New List(Of ClassTaxiVoiceCallRecord)
                While sqlrdr.Read
                    Dim r = GetClassFromReader(sqlrdr, True)
                    If r IsNot Nothing Then
                        result.Add(r)
                    End If
                End While
                Return result
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRecordListByDate")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Shared mapper for the TaxiVoiceCallMsg queries, reading columns by name. SqlDataReader falls
    ''' back to a case-insensitive match, so "AckDate" finds the ackDate alias. Every SELECT that
    ''' uses this mapper must provide that alias and each column read below.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader, Optional ByVal hasVoiceData As Boolean = True) As ClassTaxiVoiceCallRecord
        Try
            Dim [myClass] = New ClassTaxiVoiceCallRecord

            With [myClass]
                .AckDate = CDate(r("AckDate"))
                ' Convert.ToString turns DBNull into an empty string, so missing acknowledgement
                ' text keeps the row. Columns read with CStr, CDate, CByte, CUShort, CBool or CInt
                ' still throw on DBNull and drop the row.
                .ackAddr = Convert.ToString(r("ackAddr"))
                .ackDriverPhone = Convert.ToString(r("ackDriverPhone"))
                .ackTid = Convert.ToString(r("ackTid"))
                .ackVno = Convert.ToString(r("ackVno"))
                ' CByte throws for values outside 0 to 255, and CUShort below throws for a callId
                ' outside 0 to 65535. Either failure makes the whole record Nothing.
                .callChannel = CByte(r("callChannel"))
                If hasVoiceData Then
                    .callData = CType(r("callData"), Byte())
                End If
                .callDate = CDate(r("callDate"))
                .callId = CUShort(r("callId"))
                .callPhone = CStr(r("callPhone"))
                .callResult = CBool(r("callResult"))
                .callSrc = CType(r("callSrc"), EnumAccessDeviceType)
                .companyID = CStr(r("companyID"))
                .companyName = Convert.ToString(r("companyName"))
                .createDate = CDate(r("createDate"))
                .result = CType(r("result"), Voice.EnumVoiceCmdResult)
                .sendSms = Convert.ToString(r("sendSms"))
                .sn = CInt(r("sn"))
                .callSrc = CType(r("callSrc"), EnumAccessDeviceType)

            End With
            Return [myClass]
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceCallRecordManger_GetClassFromReader")
        End Try

        ' Reached only after the error is logged; callers test for Nothing and leave the row out
        ' of their list.
        Return Nothing

    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal: it's becomes it''s. %
    ''' and _ are left as they are, so in LIKE patterns they still act as wildcards.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
