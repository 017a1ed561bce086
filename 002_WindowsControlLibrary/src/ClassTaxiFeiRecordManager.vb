' Reads, lists, inserts and updates TaxiFeiRecord rows in a SQL Server database and maps each row
' into a ClassTaxiFeiRecord. Most operations come in pairs: the overload taking a connection
' string opens a SqlConnection and passes it to its SqlConnection twin, and the connection closes
' when the Using block ends; the twin expects a connection the caller has already opened. Query
' text is built by concatenation and run through SqlGetReader or SqlExecuteNonQuery, and each row
' read passes through GetClassFromReader, which decides whether the joined vehicle number is read.
' Exceptions caught inside the Try blocks are logged through My.Application.Log and turned into
' Nothing or -1, so callers see failure only as those return values. The pay-status updaters first
' look a record up, by ID or by its call keys, and write only when the stored status allows the
' change.
Imports System.Data.SqlClient
''' <summary>
''' Declares no fields, so each call depends only on its arguments and the database, and no state is
''' carried from one call to the next.
''' </summary>
Public Class ClassTaxiFeiRecordManager
    Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord)

    ''' <summary>删除表的指定记录</summary>
    Public Function Delete(ByVal dbStr As String, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Delete
    End Function
    Public Function DeleteNotUse(ByVal sqlConn As SqlConnection, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Delete
    End Function
    ''' <summary>删除表的指定记录</summary>
    Public Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).DeleteByFlag
    End Function
    ''' <summary>删除表的指定记录</summary>
    Public Function DeleteByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).DeleteByFlag
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassByFlag(ByVal dbStr As String, ByVal id As Integer) As ClassTaxiFeiRecord Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetClassByFlag
        ' The id is passed straight through as the record ID, so this is a by-ID lookup despite
        ' the method's name.
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' Returning from inside Using still disposes the connection, so the record is
                ' fully read before the connection closes.
                Return GetClassByID(sqlConn, id)
            End Using
        Catch ex As Exception
            ' A failure to open the connection ends up here and gives Nothing, the same result as
            ' "no such record".
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByID")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As ClassTaxiFeiRecord Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetClassByFlag
        Return Nothing
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassByID(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As ClassTaxiFeiRecord Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetClassByFlag
        Try

            ' The query reads only TaxiFeiRecord columns and does not join Vehicle, which is why
            ' the reader below is called with isContainsVno set to False.
            Dim mySqlString As String = "select * from taxifeirecord where ID=" & flag
            Using r As SqlDataReader = SqlGetReader(sqlConn, mySqlString, "GetClassByID")
                ' The Return inside the loop takes the first row only; if no row matches, the loop
                ' body never runs and the method falls through to Nothing.
                While r.Read()
                    ' If mapping fails, GetClassFromReader has already logged the error and
                    ' returns Nothing, and that Nothing is passed on as the result.
                    Return GetClassFromReader(r, False)
                End While
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByID")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As ClassTaxiFeiRecord Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetClassByFlag
        Return Nothing
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassTaxiFeiRecord
        Try
            ' Every column must be present in the result set, including vehicleno, so this
            ' overload fits only the joined queries; a missing column or a DBNull that CType
            ' cannot convert throws and lands in the Catch.
            Dim t As ClassTaxiFeiRecord
            t = New ClassTaxiFeiRecord()
            With t
                ' Only companyId and operateUser are trimmed; the other string columns keep any
                ' padding the database returns.
                .companyId = Trim(CType(r("companyId"), String))
                .fei = CType(r("fei"), Decimal)
                .feiType = CType(r("feiType"), Byte)
                .operateUser = Trim(CType(r("operateUser"), String))
                .oprDate = CType(r("oprDate"), Date)
                .oprIp = CType(r("oprIp"), String)
                .tid = CType(r("tid"), String)
                .yuE = CType(r("yuE"), Double)
                .vno = CType(r("vehicleno"), String)
                .addr = CType(r("addr"), String)
                .callID = CType(r("callID"), Integer)
                .driverPayStatus = CType(r("driverPayStatus"), Byte)
                .passengerPayStatus = CType(r("passengerPayStatus"), Byte)
                ' id is assigned from the raw reader value without an explicit CType, so the
                ' conversion depends on the type of the id property.
                .id = r("id")
            End With
            Return t
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetClassFromReader")
        End Try
        ' Reached only after a logged exception; list builders skip a Nothing row rather than
        ' stop.
        Return Nothing
    End Function
    ''' <summary>获得指定的一个对象</summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader, ByVal isContainsVno As Boolean) As ClassTaxiFeiRecord
        Try
            Dim t As ClassTaxiFeiRecord
            ' Same mapping as the one-argument overload except that vehicleno is optional, so
            ' single-table queries can reuse it without failing on a missing column.
            t = New ClassTaxiFeiRecord()
            With t
                .companyId = Trim(CType(r("companyId"), String))
                .fei = CType(r("fei"), Decimal)
                .feiType = CType(r("feiType"), Byte)
                .operateUser = Trim(CType(r("operateUser"), String))
                .oprDate = CType(r("oprDate"), Date)
                .oprIp = CType(r("oprIp"), String)
                .tid = CType(r("tid"), String)
                .yuE = CType(r("yuE"), Double)
                ' When False, vno keeps whatever value a new ClassTaxiFeiRecord starts with.
                If isContainsVno Then
                    .vno = CType(r("vehicleno"), String)
                End If
                .addr = CType(r("addr"), String)
                .callID = CType(r("callID"), Integer)
                .driverPayStatus = CType(r("driverPayStatus"), Byte)
                .passengerPayStatus = CType(r("passengerPayStatus"), Byte)
                .id = r("id")
            End With
            Return t
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn,時間,类型的对象的列表</summary>
    Public Function GetListByCentersnDateType(ByVal dbStr As String, ByVal centersn As Integer, ByVal startTime As Date, ByVal endTime As Date, ByVal ft As EnumTaxiFeiType, ByVal tidList As String) As List(Of ClassTaxiFeiRecord)
        ' On any failure, including a failed Open, the caller gets Nothing rather than an empty
        ' list, so Nothing and an empty list mean different things.
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByCentersnDateType(sqlConn, centersn, startTime, endTime, ft, tidList)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByCentersnDateType")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn,時間,类型的对象的列表</summary>
    Public Function GetListByCentersnDateType(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal startTime As Date, ByVal endTime As Date, ByVal ft As EnumTaxiFeiType, ByVal tidList As String) As List(Of ClassTaxiFeiRecord)
        Try
            ' Joins group to vehicle to fee record, matching Vehicle.TerminalID against
            ' TaxiFeiRecord.TID and keeping rows whose group has the given CenterSN; both date
            ' bounds are inclusive and formatted by SqlDateText.
            Dim strsql As String = "SELECT     TaxiFeiRecord.*,vehicle.vehicleno " & _
      " FROM         _Grouping INNER JOIN " & _
      " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
      " TaxiFeiRecord ON Vehicle.TerminalID = TaxiFeiRecord.TID " & _
      " WHERE     (_Grouping.CenterSN = " & centersn & ") and (oprDate>='" & SqlDateText(startTime) & "' and oprDate<='" & SqlDateText(endTime) & "')"
            ' The enum is narrowed to Byte so its numeric value, not its name, goes into the SQL
            ' text.
            Dim [ctype] As Byte = ft
            ' Only 人工 and Call台 add a feiType filter; all, and any other value with no Case here,
            ' returns every fee type.
            Select Case ft
                Case EnumTaxiFeiType.人工, EnumTaxiFeiType.Call台
                    strsql = strsql & " and TaxiFeiRecord.feiType=" & [ctype]
                Case EnumTaxiFeiType.all
                    '不过滤
            End Select
            ' An empty tidList means no terminal filter; a Nothing tidList throws here, and the
            ' Catch makes the method return Nothing.
            If tidList.Length > 0 Then
                ' Split always yields at least one element, so the loop runs at least once and t1
                ' is never empty afterwards; an entry left blank by ",," becomes a TerminalID=''
                ' condition.
                Dim t As String() = tidList.Split(",")
                Dim t1 As String = ""
                For Each tid As String In t
                    ' Each terminal ID is trimmed and its single quotes are doubled before it is
                    ' placed inside the quoted literal.
                    t1 = t1 & " or Vehicle.TerminalID='" & Replace(Trim(tid), "'", "''") & "'"
                Next
                If t1.Length > 0 Then
                    ' Mid from position 4 drops the first " or" of the accumulated text; for " or
                    ' Vehicle.TerminalID='A' or Vehicle.TerminalID='B'" it keeps "
                    ' Vehicle.TerminalID='A' or Vehicle.TerminalID='B'", which is then wrapped in
                    ' parentheses so the OR chain does not escape the AND conditions.
                    t1 = Mid(t1, 4)
                    strsql = strsql & " and (" & t1 & ")"
                End If
            End If

            Dim arr As New List(Of ClassTaxiFeiRecord)
            Using r As SqlDataReader = SqlGetReader(sqlConn, strsql, "GetListByCentersnDateType")
                While r.Read()
                    ' True is needed because the query adds vehicle.vehicleno to the selected
                    ' columns.
                    Dim o As ClassTaxiFeiRecord = GetClassFromReader(r, True)
                    If Not o Is Nothing Then
                        arr.Add(o)
                    End If
                End While
            End Using
            ' An empty list means the query ran and matched nothing.
            Return arr

        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByCentersnDateType")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn,時間统计呼叫台的信息费记录</summary>
    Public Function GetCallTotalByCentersnDateType(ByVal dbStr As String, ByVal centersn As Integer, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiFeiRecord)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' Connection handling matches the other string overloads: the connection lives
                ' only for this call, and failures come back as Nothing.
                Return GetCallTotalByCentersnDateType(sqlConn, centersn, startTime, endTime)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetCallTotalByCentersnDateType")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn,時間统计呼叫台的信息费记录</summary>
    Public Function GetCallTotalByCentersnDateType(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiFeiRecord)
        Try
            'Modify 2014-04-22 统计当日令牌数量
            Dim strsql As String = "SELECT     TaxiFeiRecord.*,vehicle.vehicleno " & _
                                  " FROM         _Grouping INNER JOIN " & _
                                  " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
                                  " TaxiFeiRecord ON Vehicle.TerminalID = TaxiFeiRecord.TID " & _
                                  " WHERE     (_Grouping.CenterSN = " & centersn & ") and (oprDate>='" & SqlDateText(startTime) & "' and oprDate<='" & SqlDateText(endTime) & "')"
            ' Unlike GetListByCentersnDateType, the fee type is fixed to Call台, so only call-desk
            ' records are counted.
            Dim [ctype] As Byte = EnumTaxiFeiType.Call台
            strsql = strsql & " and TaxiFeiRecord.feiType=" & [ctype]
            Dim arr As New List(Of ClassTaxiFeiRecord)
            Using r As SqlDataReader = SqlGetReader(sqlConn, strsql, "GetCallTotalByCentersnDateType")
                While r.Read()
                    Dim o As ClassTaxiFeiRecord = GetClassFromReader(r, True)
                    If Not o Is Nothing Then
                        arr.Add(o)
                    End If
                End While
            End Using
            ' Holds one record per terminal; the list read from the query is kept apart so the
            ' grouping below can query it repeatedly.
            Dim resultList As New List(Of ClassTaxiFeiRecord)
            If arr.Count > 0 Then
                ' Collects each terminal ID present in the result once, so the loop below runs
                ' once per terminal.
                Dim tidList As List(Of String) = (From ctfr As ClassTaxiFeiRecord In arr Select ctfr.tid).Distinct.ToList
                For Each tid As String In tidList
                    ' Gathers all of one terminal's records with the highest ackCount first;
                    ' ToList always returns a list, even an empty one, so infoList is never
                    ' Nothing here.
                    Dim infoList As List(Of ClassTaxiFeiRecord) = (From ctfr As ClassTaxiFeiRecord In arr Where ctfr.tid = tid Order By ctfr.ackCount Descending).ToList
                    If Not infoList Is Nothing Then
                        ' Example: a terminal with three records whose ackCount values are 5, 2
                        ' and 0 yields the record with 5, which leaves with ackCount set to 3.
                        If infoList.Count > 1 Then
                            '获取最大信息费  此处若由于跆号关系，从未更新过 最大信息费的数据的记录，应该获取就是第一个
                            Dim packCount As Integer = infoList.Count
                            ' Overwrites ackCount on the record taken from the query. The returned
                            ' record therefore carries the terminal's call-desk record count.
                            infoList.Item(0).ackCount = packCount
                            resultList.Add(infoList.Item(0))
                        Else
                            ' A single record gets ackCount 1, which is also its record count, so
                            ' both branches store the number of records for that terminal.
                            Dim packCount As Integer = 1
                            infoList.Item(0).ackCount = packCount
                            resultList.Add(infoList.Item(0))
                        End If
                    Else
                        Dim ctfr As New ClassTaxiFeiRecord With {.tid = tid, .ackCount = 0}
                        resultList.Add(ctfr)
                    End If
                Next
                ' The returned records are the same objects that were read from the query, with
                ' ackCount replaced, so nothing else should rely on their original ackCount.
                Return resultList
            Else
                ' With no rows, the empty list from the query is returned as is, so callers still
                ' get a list and not Nothing.
                Return arr
            End If

        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetCallTotalByCentersnDateType")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn的对象的列表</summary>
    Public Function GetListByFlag(ByVal dbStr As String, ByVal centersn As Integer) As List(Of ClassTaxiFeiRecord) Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetListByFlag
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' The integer passed to this interface method is treated as a CenterSN, not a
                ' record ID.
                Return GetListByCentersn(sqlConn, centersn)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定Centersn的对象的列表</summary>
    Public Function GetListByCentersn(ByVal sqlConn As SqlConnection, ByVal centersn As Integer) As List(Of ClassTaxiFeiRecord) Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetListByFlag
        Try
            ' Same join as the date-range query but with no date, type or terminal filter, so
            ' every fee record of the center's vehicles is returned.
            Dim strsql As String = "SELECT     TaxiFeiRecord.*,vehicle.vehicleno " & _
       " FROM         _Grouping INNER JOIN " & _
       " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
       " TaxiFeiRecord ON Vehicle.TerminalID = TaxiFeiRecord.TID " & _
       " WHERE     (_Grouping.CenterSN = " & centersn & ") "
            Dim arr As New List(Of ClassTaxiFeiRecord)
            Using r As SqlDataReader = SqlGetReader(sqlConn, strsql, "GetListByCentersn")
                While r.Read()
                    Dim o As ClassTaxiFeiRecord = GetClassFromReader(r, True)
                    If Not o Is Nothing Then
                        arr.Add(o)
                    End If
                End While
            End Using
            Return arr
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定用户名的对象的列表</summary>
    Public Function GetListByUserName(ByVal dbStr As String, ByVal userName As String) As List(Of ClassTaxiFeiRecord) Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetListByFlag
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' A failed Open or query yields Nothing, matching the other list methods.
                Return GetListByUserName(sqlConn, userName)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByUserName")
        End Try
        Return Nothing
    End Function
    ''' <summary>获得指定用户名的对象的列表</summary>
    Public Function GetListByUserName(ByVal sqlConn As SqlConnection, ByVal userName As String) As List(Of ClassTaxiFeiRecord) Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).GetListByFlag
        Try
            ' Adds UserInfo so the center comes from the user's Centersn; single quotes in the
            ' user name are doubled before it is placed in the literal.
            Dim strsql As String = "SELECT     TaxiFeiRecord.*,vehicle.vehicleno " & _
       " FROM         _Grouping INNER JOIN " & _
       " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN " & _
       " TaxiFeiRecord ON Vehicle.TerminalID = TaxiFeiRecord.TID INNER JOIN " & _
       " UserInfo ON _Grouping.CenterSN = UserInfo.Centersn " & _
       " WHERE     (UserInfo.UserName = '" & Replace(userName, "'", "''") & "')"
            Dim arr As New List(Of ClassTaxiFeiRecord)
            Using r As SqlDataReader = SqlGetReader(sqlConn, strsql, "GetListByCentersn")
                While r.Read()
                    ' A user whose center has several UserInfo rows with the same name would make
                    ' the join repeat records; each row read is mapped and added as it comes.
                    Dim o As ClassTaxiFeiRecord = GetClassFromReader(r, True)
                    If Not o Is Nothing Then
                        arr.Add(o)
                    End If
                End While
            End Using
            Return arr
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ GetListByUserName")
        End Try
        Return Nothing
    End Function
    ''' <summary>在表中插入一个新的对象,成功时返回其ID,失败时返回-1</summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Insert
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' -1 covers both a connection failure here and a failure inside the SqlConnection
                ' overload.
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ Insert")

        End Try
        Return -1
    End Function
    ''' <summary>在表中插入一个新的对象,成功时返回其ID,失败时返回-1</summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Insert
        Try
            With t
                ' oprDate is taken from Now at the moment of insertion, not from t.oprDate; id,
                ' vehicle number and both pay statuses are not supplied, so the table decides
                ' their values.
                Dim mySqlString As String = "INSERT INTO TaxiFeiRecord  " & _
                    "(TID, companyId, yuE, operateUser, oprDate, oprIp, fei, feiType, addr, callID, callPhone) " & _
                    " VALUES     ('" & Replace(Trim(.tid), "'", "''") & "','" & Replace(Trim(.companyId), "'", "''") & "'," & .yuE & ",'" & Replace(.operateUser, "'", "''") & "','" & SqlDateText(Now) & "','" & Replace(Trim(.oprIp), "'", "''") & "'," & .fei & "," & CType(.feiType, Byte) & ",'" & Replace(.addr, "'", "''") & "'," & .callID & ",'" & Replace(t.callPhone, "'", "''") & "')"
                ' Whatever SqlExecuteNonQuery returns is passed back unchanged; -1 is produced
                ' only by the Catch paths.
                Return SqlExecuteNonQuery(sqlConn, mySqlString)
            End With
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordManager_ Insert")
        End Try
        Return -1
    End Function

    Public Function GetClassByID(ByVal dbStr As String, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal tid As String) As ClassTaxiFeiRecord
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' This overload identifies a record by its call keys (terminal, company, call ID
                ' and phone) instead of by the row ID.
                Return GetClassByID(sqlConn, companyID, callID, callPhone, tid)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByID1")
        End Try
        Return Nothing
    End Function

    Public Function GetClassByID(ByVal sqlConn As SqlConnection, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal tid As String) As ClassTaxiFeiRecord

        Try
            ' All four keys must match; callId is numeric and unquoted, while the three strings
            ' have single quotes doubled.
            Dim mySqlString As String = " SELECT * FROM TaxiFeiRecord " & _
                " WHERE    (TID = '" & Replace(tid, "'", "''") & "') AND (companyId = '" & Replace(companyID, "'", "''") & "') AND (callId = " & callID & ") AND (callPhone = '" & Replace(callPhone, "'", "''") & "')"
            Using r As SqlDataReader = SqlGetReader(sqlConn, mySqlString, "GetClassByID1")
                While r.Read()
                    ' Only the first matching row is returned, so duplicates of the same call keys
                    ' are never seen; False is used because Vehicle is not joined.
                    Return GetClassFromReader(r, False)
                End While
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByID1")
        End Try
        Return Nothing
    End Function

    ''' <summary>自动设置乘客结款数据</summary>
    Public Function UpdatePassengerPayStatus(ByVal dbStr As String, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal pstatus As EnumPayStatus, ByVal tid As String) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.UpdatePassengerPayStatus(sqlConn, companyID, callID, callPhone, pstatus, tid)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdatePassengerPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置乘客结款数据</summary>
    Public Function UpdatePassengerPayStatus(ByVal sqlConn As SqlConnection, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal pstatus As EnumPayStatus, ByVal tid As String) As Integer
        Try
            ' The record is looked up on the same open connection, so the caller's connection must
            ' already be open before this call.
            Dim ctfr As ClassTaxiFeiRecord = GetClassByID(sqlConn, companyID, callID, callPhone, tid)
            ' The write happens only for the move 未结款 to 已结款; any other requested status, a record
            ' already in another state, or a missing record skips the update and returns -1.
            If Not ctfr Is Nothing AndAlso ctfr.passengerPayStatus = EnumPayStatus.未结款 AndAlso pstatus = EnumPayStatus.已结款 Then
                ' The update targets the row ID found by the lookup, so only that one record
                ' changes even if others share the call keys.
                Dim mySqlString As String = "UPDATE    TaxiFeiRecord  SET   passengerPayStatus =  " & CType(pstatus, Byte) & " WHERE    id = " & ctfr.id
                Return SqlExecuteNonQuery(sqlConn, mySqlString)
            End If
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdatePassengerPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置乘客结款数据</summary>
    Public Function UpdatePassengerPayStatus(ByVal dbStr As String, ByVal dbSnList As List(Of Integer), ByVal pstatus As EnumPayStatus) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' The string overload adds only connection handling; its result is the count from
                ' the list overload, or -1 on failure.
                Return Me.UpdatePassengerPayStatus(sqlConn, dbSnList, pstatus)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdatePassengerPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置乘客结款数据</summary>
    Public Function UpdatePassengerPayStatus(ByVal sqlConn As SqlConnection, ByVal dbSnList As List(Of Integer), ByVal pstatus As EnumPayStatus) As Integer
        Try
            Dim count As Integer = 0
            ' An empty list skips the loop and returns 0, unlike UpdateDriverPayStatus, which
            ' returns -1 for an empty list.
            For Each v As Integer In dbSnList
                ' Each entry is treated as a row ID and looked up one at a time, so every ID costs
                ' a query before any update.
                Dim ctfr As ClassTaxiFeiRecord = GetClassByID(sqlConn, v)
                If Not ctfr Is Nothing AndAlso ctfr.passengerPayStatus = EnumPayStatus.未结款 AndAlso pstatus = EnumPayStatus.已结款 Then
                    Dim mySqlString As String = "UPDATE    TaxiFeiRecord  SET   passengerPayStatus =  " & CType(pstatus, Byte) & " WHERE    id =" & ctfr.id
                    ' Adds each update's result, so the total counts only IDs that passed the
                    ' status check; repeated IDs are checked again and skipped once already paid.
                    count = count + SqlExecuteNonQuery(sqlConn, mySqlString)
                End If
            Next
            ' Entries that are missing, already paid, or given a status other than 已结款 are
            ' silently left out of the count.
            Return count
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdatePassengerPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置司机结款数据</summary>
    Public Function UpdateDriverPayStatus(ByVal dbStr As String, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal pstatus As EnumPayStatus, ByVal tid As String) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.UpdateDriverPayStatus(sqlConn, companyID, callID, callPhone, pstatus, tid)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdateDriverPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置司机结款数据</summary>
    Public Function UpdateDriverPayStatus(ByVal sqlConn As SqlConnection, ByVal companyID As String, ByVal callID As Integer, ByVal callPhone As String, ByVal pstatus As EnumPayStatus, ByVal tid As String) As Integer
        Try
            ' Uses the same call-key lookup as the passenger update, so it finds the first record
            ' that matches all four keys.
            Dim ctfr As ClassTaxiFeiRecord = GetClassByID(sqlConn, companyID, callID, callPhone, tid)
            ' Allows only a one-step advance: the stored numeric status must be exactly one less
            ' than the requested one, and the request may not be 未结款. Example: stored 1 with
            ' requested 2 updates; stored 1 with requested 3, or a repeat of stored 2 with
            ' requested 2, returns -1.
            If Not ctfr Is Nothing AndAlso CType(ctfr.driverPayStatus, Byte) = CType(pstatus, Byte) - 1 AndAlso pstatus <> EnumPayStatus.未结款 Then
                Dim mySqlString As String = "UPDATE    TaxiFeiRecord  SET   driverPayStatus =  " & CType(pstatus, Byte) & " WHERE    id=" & ctfr.id
                Return SqlExecuteNonQuery(sqlConn, mySqlString)
            End If
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdateDriverPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置司机结款数据</summary>
    Public Function UpdateDriverPayStatus(ByVal dbStr As String, ByVal dbSnList As List(Of Integer), ByVal pstatus As EnumPayStatus) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' Returns whatever the list overload gives, including -1 for an empty list.
                Return Me.UpdateDriverPayStatus(sqlConn, dbSnList, pstatus)
            End Using
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdateDriverPayStatus")
        End Try
        Return -1
    End Function

    ''' <summary>自动设置司机结款数据</summary>
    Public Function UpdateDriverPayStatus(ByVal sqlConn As SqlConnection, ByVal dbSnList As List(Of Integer), ByVal pstatus As EnumPayStatus) As Integer
        Try
            ' An empty list returns -1 at once, so callers cannot tell it apart from a failure.
            If dbSnList.Count = 0 Then
                Return -1
            End If
            Dim count As Integer = 0
            For Each v As Integer In dbSnList
                Dim ctfr As ClassTaxiFeiRecord = GetClassByID(sqlConn, v)
                ' Same one-step rule as the call-key overload, applied to each row ID in turn; IDs
                ' that are missing or not one step behind are skipped.
                If Not ctfr Is Nothing AndAlso pstatus <> EnumPayStatus.未结款 AndAlso CType(ctfr.driverPayStatus, Byte) = CType(pstatus, Byte) - 1 Then
                    ' Uses the list value v, which equals the looked-up record's id because the
                    ' record was fetched by that ID.
                    Dim mySqlString As String = "UPDATE    TaxiFeiRecord  SET   driverPayStatus =  " & CType(pstatus, Byte) & " WHERE    id =" & v
                    Dim ret As Integer = SqlExecuteNonQuery(sqlConn, mySqlString)
                    count = count + ret
                End If
            Next
            ' Counts the results of the updates actually run; a list where nothing qualifies
            ' returns 0.
            Return count
        Catch ex As Exception
            Dim application As My.MyApplication = My.Application
            application.Log.WriteException(ex, TraceEventType.Critical, "UpdateDriverPayStatus")
        End Try
        Return -1
    End Function


    ''' <summary>保存指定的一个对象</summary>
    Public Function Update(ByVal dbStr As String, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Update
    End Function
    ''' <summary>保存指定的一个对象</summary>
    Public Function UpdateNotUse(ByVal sqlConn As SqlConnection, ByVal t As ClassTaxiFeiRecord) As Integer Implements InterfaceSqlCommon(Of ClassTaxiFeiRecord).Update
    End Function
End Class
