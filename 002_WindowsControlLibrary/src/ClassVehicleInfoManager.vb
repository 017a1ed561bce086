' Keeps an in-memory cache of vehicle rows and runs the SQL Server queries and writes against the
' Vehicle table and the _Grouping, GroupInfo and UserInfo tables that place vehicles in groups
' under centers. Every row read through a SqlDataReader is mapped by GetVehicleInfoFromReader. The
' single-vehicle lookups by vsn, terminal ID or vehicle number try the cache first, then read the
' database and file the result under all three keys through SyncVehicleInfoList. Most operations
' come in pairs: the overload taking a connection string opens and disposes its own connection and
' calls the overload taking an open SqlConnection, which builds the SQL text with SqlSafe and
' SqlDateText and does the work. Failures become Nothing, False or -1 rather than exceptions. The
' insert, update and delete methods leave the cache alone, so InitVehicleList or a forced lookup
' is needed before the cache shows their effect.
Imports System.Data.SqlClient
Imports WindowsControlLibrary.ModuleSql
<Serializable()> _
Public Class ClassVehicleInfoManager
    ''' <summary>
    ''' The three tables hold the same ClassVehicleInfo objects under different keys: this one under
    ''' the Integer Vsn, the next two under the TId and VehicleNO strings. The synchronized wrappers
    ''' make each single get, set or remove thread-safe. A sequence of them, as in Remove or
    ''' SyncVehicleInfoList, is not atomic, and enumeration still needs SyncRoot, as in
    ''' GetVehicleInfoList.
    ''' </summary>
    Private vehicleInfoList As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Keyed by VehicleNO. Two vehicles with the same number share one key, so only the one synced
    ''' last is found here, while both stay in the Vsn table.
    ''' </summary>
    Private vehicleInfoListByVno As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Keyed by the trimmed TerminalID that GetVehicleInfoFromReader sets on each object.
    ''' GetVehicleInfoByTid looks the tid up exactly as passed.
    ''' </summary>
    Private vehicleInfoListByTid As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' The list queries append this to their WHERE clause unless isContainsOverDate is set. It
    ''' starts with "and", so it needs a WHERE before it and must come before the ORDER BY. It keeps
    ''' enabled vehicles whose service end day is after today, or whose end day equals their
    ''' register day. Example: an end time tomorrow gives datediff(day, end, today) = -1 and is
    ''' kept. An end time today gives 0 and is dropped, unless RegisterTime falls on that same day.
    ''' </summary>
    Private vehicleAddtional As String = " and  vehicle.vehicleenablestate='true' and (datediff(day,vehicle.EndServerTime,GETDATE())<0  or datediff(day,vehicle.EndServerTime,vehicle.RegisterTime)=0 ) "

    ''' <summary>
    ''' Copies the values of the Vsn table into a new list. The order follows the hashtable's
    ''' buckets and is not defined, so sort the result if order matters.
    ''' </summary>
    Public Function GetVehicleInfoList() As List(Of ClassVehicleInfo)
        Dim vehicleInfoResult As New List(Of ClassVehicleInfo)
        ' The returned list is new, but its objects are the cached ones, so changes to them show
        ' in the cache. Enumeration holds the table's SyncRoot, so writes from other threads wait
        ' until the loop ends.
        SyncLock vehicleInfoList.SyncRoot
            Dim de As IDictionaryEnumerator = vehicleInfoList.GetEnumerator
            Dim AMap As DictionaryEntry = Nothing
            Do While de.MoveNext
                AMap = CType(de.Current, DictionaryEntry)
                vehicleInfoResult.Add(AMap.Value)
            Loop
        End SyncLock
        Return vehicleInfoResult
    End Function

    ''' <summary>
    ''' Returns the live Vsn table itself, not a copy. Callers that change it change the cache, and
    ''' callers that enumerate it must lock its SyncRoot as GetVehicleInfoList does. Its keys are
    ''' boxed Integer vsn values.
    ''' </summary>
    Public Function GetVehicleInfoHash() As Hashtable
        Return vehicleInfoList
    End Function
    ''' <summary>
    ''' Counts the Vsn table only. The Tid and Vno tables can hold a different number of keys, for
    ''' example when two vehicles share one VehicleNO.
    ''' </summary>
    Public Function GetVehicleInfoCount() As Integer
        Return vehicleInfoList.Count
    End Function
    ''' <summary>
    ''' Removes the keys taken from v itself from each table, whether or not the entries under them
    ''' are v. If v's TId or VehicleNO differ from those of the cached object with the same Vsn,
    ''' that object's old keys stay in the Tid and Vno tables. A Nothing TId or VehicleNO makes the
    ''' Hashtable lookup throw ArgumentNullException, which is not caught here.
    ''' </summary>
    Public Sub Remove(ByVal v As ClassVehicleInfo)
        Dim aMap As ClassVehicleInfo = vehicleInfoList.Item(v.Vsn)
        If aMap IsNot Nothing Then
            vehicleInfoList.Remove(v.Vsn)
        End If
        aMap = vehicleInfoListByTid.Item(v.TId)
        If aMap IsNot Nothing Then
            vehicleInfoListByTid.Remove(v.TId)
        End If
        aMap = vehicleInfoListByVno.Item(v.VehicleNO)
        If aMap IsNot Nothing Then
            vehicleInfoListByVno.Remove(v.VehicleNO)
        End If
    End Sub
    ''' <summary>
    ''' Takes the other two keys from the cached object itself, so all three entries of that vehicle
    ''' go together. A vsn absent from the Vsn table leaves every table untouched, even if the Tid
    ''' or Vno tables still hold that vehicle.
    ''' </summary>
    Public Sub Remove(ByVal vsn As Integer)
        Dim aMap As ClassVehicleInfo = vehicleInfoList.Item(vsn)
        If aMap IsNot Nothing Then
            Dim bMap As ClassVehicleInfo = vehicleInfoListByTid.Item(aMap.TId)
            If bMap IsNot Nothing Then
                vehicleInfoListByTid.Remove(aMap.TId)
            End If
            bMap = vehicleInfoListByVno.Item(aMap.VehicleNO)
            If bMap IsNot Nothing Then
                vehicleInfoListByVno.Remove(aMap.VehicleNO)
            End If
            ' The Vsn entry is removed last, after its object has supplied the TId and VehicleNO
            ' keys.
            vehicleInfoList.Remove(vsn)
        End If
    End Sub


    ''' <summary>
    ''' The connection lives only for this call. The inner overload logs a query failure and returns
    ''' Nothing itself, so this catch sees only failures to open the connection.
    ''' </summary>
    Public Function GetRegisterVehicleInAccountByContactUser(ByVal dbStr As String, ByVal companyId As String, ByVal vno As String) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetRegisterVehicleInAccountByContactUser(sqlconn, companyId, vno)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRegisterVehicleInAccountByContactUser")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists vehicles in any group of any center whose UserInfo row has ContactUser equal to
    ''' companyID. vno is matched anywhere in VehicleNO after trimming, so an empty vno matches
    ''' every vehicle of those centers. DISTINCT merges the repeated rows a vehicle gets when it
    ''' sits in several groups or several users share its center. Rows the mapper rejects are
    ''' skipped, and nothing is added to the cache.
    ''' </summary>
    Public Function GetRegisterVehicleInAccountByContactUser(ByVal sqlConn As SqlConnection, ByVal companyID As String, ByVal vno As String) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "SELECT  distinct   Vehicle.*  FROM         Vehicle INNER JOIN " & _
                 " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                 " UserInfo ON _Grouping.CenterSN = UserInfo.Centersn  where UserInfo.ContactUser='" & SqlSafe(companyID) & "'  and vehicle.VehicleNO like '%" & SqlSafe(Trim(vno)) & "%'"
            Using sdr As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetRegisterVehicleInAccountByContactUser")
                Dim vehicleList As List(Of ClassVehicleInfo)
                Dim amap As ClassVehicleInfo
                vehicleList = New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        vehicleList.Add(amap)
                    End If
                Loop
                Return vehicleList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetRegisterVehicleInAccountByContactUser")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same connection-owning wrapper as the other dbStr overloads. The inner overload has its own
    ''' catch, so only connection failures are logged from here.
    ''' </summary>
    Public Function GetUnRegisterVehicleInAccountForTaxiCall(ByVal dbStr As String, ByVal centersn As Integer, ByVal companyId As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetUnRegisterVehicleInAccountForTaxiCall(sqlconn, centersn, companyId, startTime, endTime)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetUnRegisterVehicleInAccountForTaxiCall")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no vehicle matches. Nothing means an exception was
    ''' thrown and logged.
    ''' </summary>
    Public Function GetUnRegisterVehicleInAccountForTaxiCall(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal companyId As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassVehicleInfo)
        Try
            ' Finds terminals that acknowledged a taxi call for companyId inside the window, with
            ' callSrc 1 and isAcked 1. Terminals that are grouped under centersn and acked within
            ' the same window are excluded. ackTid may carry a prefix, so both sides compare only
            ' its last 12 characters with TerminalID: right(p.tid,12) outside and
            ' SUBSTRING(ackTid, LEN-11, 12) inside. Example: a 15-character ackTid is matched on
            ' characters 4 to 15. Both time bounds are inclusive.
            Dim sqlstr As String = "SELECT     vehicle.*  FROM         (SELECT DISTINCT TaxiDriverAckInfo.ackTid AS tid                        " & _
                      "FROM          TaxiVoiceCallMsg INNER JOIN                                               " & _
                      "TaxiDriverAckInfo ON TaxiVoiceCallMsg.callPhone = TaxiDriverAckInfo.callPhoneNum AND TaxiVoiceCallMsg.callID = TaxiDriverAckInfo.callId AND                                                " & _
                      "TaxiVoiceCallMsg.companyID = TaxiDriverAckInfo.companyID                        " & _
                      "WHERE      (TaxiVoiceCallMsg.companyID = '" & SqlSafe(companyId) & "') AND (TaxiVoiceCallMsg.callDate >= '" & SqlDateText(startTime) & "') AND                                                " & _
                      "(TaxiVoiceCallMsg.callDate <= '" & SqlDateText(endTime) & "') AND (TaxiVoiceCallMsg.callSrc = 1) AND (TaxiVoiceCallMsg.isAcked = 1)) AS p INNER JOIN                       " & _
                      "Vehicle ON right(p.tid,12) = Vehicle.TerminalID  WHERE     (p.tid NOT IN                           " & _
                      "(SELECT DISTINCT TaxiDriverAckInfo_1.ackTid AS tid                                                     " & _
                      "FROM          _Grouping INNER JOIN                                                                            " & _
                      "Vehicle AS Vehicle_1 ON _Grouping.VehicleSN = Vehicle_1.VehicleSN INNER JOIN                                                                            " & _
                      "TaxiDriverAckInfo AS TaxiDriverAckInfo_1 ON Vehicle_1.TerminalID = SUBSTRING(TaxiDriverAckInfo_1.ackTid,                                                                             " & _
                      "LEN(TaxiDriverAckInfo_1.ackTid) - 11, 12)                                                     " & _
                      "WHERE      (TaxiDriverAckInfo_1.createDate >= '" & SqlDateText(startTime) & "') AND (TaxiDriverAckInfo_1.createDate <= '" & SqlDateText(endTime) & "') AND                                                                             " & _
                      "(_Grouping.CenterSN IN (" & centersn & "))))"
            ' centersn is an Integer, so it is written into the IN list unquoted. A single value
            ' there works like an equality test.
            Dim vehicleList As New List(Of ClassVehicleInfo)
            Using sdr As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetUnRegisterVehicleInAccountForTaxiCall")
                Dim amap As ClassVehicleInfo
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        vehicleList.Add(amap)
                    End If
                Loop
            End Using
            Return vehicleList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetUnRegisterVehicleInAccountForTaxiCall")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens and disposes its own connection around the inner overload.
    ''' </summary>
    Public Function GetAllUnRegisterVehicles(ByVal dbStr As String) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetAllUnRegisterVehicles(sqlconn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllUnRegisterVehicles")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns vehicles with no _Grouping row at all, that is, vehicles not placed in any group of
    ''' any center. No enable-state or service-date filter is applied, and the cache is not updated.
    ''' </summary>
    Public Function GetAllUnRegisterVehicles(ByVal sqlConn As SqlConnection) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "select * from vehicle where vehiclesn not in " & _
                " (select vehiclesn from _grouping) "
            Using sdr As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetAllUnRegisterVehicles")
                Dim vehicleList As List(Of ClassVehicleInfo)
                Dim amap As ClassVehicleInfo
                vehicleList = New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        vehicleList.Add(amap)
                    End If
                Loop
                Return vehicleList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllUnRegisterVehicles")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Inserts a bare vehicle row for a terminal. Caller values go to TerminalId, ProductModel,
    ''' SimNO and VehicleNO. ClassVehicleInfo builds Owner and OwnerPhone1 from the car color and
    ''' the syID and xyID numbers, and the remaining columns get the placeholder 1. RegisterTime is
    ''' now and EndServerTime one year later, so the new row passes the vehicleAddtional filter at
    ''' once. Returns True only when the insert reports a positive count. A blank terminal ID, zero
    ''' rows or an exception give False. The cache is not updated.
    ''' </summary>
    Public Function InsertNewVehicleGB(ByVal myTerminalid As String, ByVal vno As String, ByVal simNo As String, _
                                     ByVal carColor As UInt16, ByVal manuId As String, ByVal syID As Integer, ByVal xyID As Integer, _
                                       ByVal terminalModel As String, ByVal dbStr As String) As Boolean
        Try
            ' The ID is trimmed first, so one made only of spaces counts as blank and no
            ' connection is opened.
            If Trim(myTerminalid).Length = 0 Then
                Return False
            End If
            ' The ClassVehicleInfo instance only formats the Owner and OwnerPhone1 texts. The
            ' Using block disposes it when the method leaves, including on the early returns.
            Using vehicleInfo As New ClassVehicleInfo
                ' The empty strings and EnumGBVehicleType.其他车辆 fill the parts of the owner text
                ' this method has no values for. carColor is cast from UInt16 to EnumCarColor.
                Dim owner As String = vehicleInfo.GetExtOwner("", False, GBPlatform.EnumGBVehicleType.其他车辆, CType(carColor, EnumCarColor), "")
                Dim Phone1 As String = vehicleInfo.GetExtOwnerPhone1(EnumSex.男, syID, xyID, "", "", "", "")

                Using myConn As New SqlConnection(dbStr)
                    myConn.Open()
                    Dim sqlstr As String = ("INSERT INTO Vehicle  " & _
                     " (TerminalId, ProductModel, SimNO, VehicleNO, VehicleType, " & _
                      "VehicleModel, Owner, OwnerAddress, OwnerMobileTelephone, OwnerPhone1, " & _
                      "OwnerPhone2, OwnerPhone3, RegisterTime, EndServerTime, ServerCharge, " & _
                      "QueryPWD, EmptyCostOil, HalfCostOil, FullCostOil, VehicleEnableState) " & _
                      "VALUES  ('" & SqlSafe(myTerminalid) & "','" & SqlSafe(terminalModel) & "','" & SqlSafe(simNo) & "','" & SqlSafe(vno) & "',1,1,'" & _
                      SqlSafe(owner) & "',1,1,'" & SqlSafe(Phone1) & "',1,1,'" & SqlDateText(Now) & "','" & SqlDateText(DateAdd(DateInterval.Year, 1, Now)) & _
                      "',1,111111,1,1,1,1)")
                    ' The count returned by SqlExecuteNonQuery decides the result below. One
                    ' inserted row gives True.
                    Dim result As Integer = SqlExecuteNonQuery(myConn, sqlstr)
                    owner = Nothing
                    Phone1 = Nothing
                    sqlstr = Nothing
                    If result > 0 Then
                        Return True
                    End If
                End Using
            End Using
            ' Reached only when the insert reported zero or fewer rows.
            Return False
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertNewVehicle")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only a failure to open the connection is logged here. The inner overload logs its own
    ''' failures, and nothing tells the caller whether a row was written.
    ''' </summary>
    Public Sub InsertNewVehicle(ByVal myTerminalid As String, ByVal vno As String, ByVal simNo As String, ByVal dbStr As String)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                InsertNewVehicle(myTerminalid, vno, simNo, myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertNewVehicle")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a minimal vehicle row. Only TerminalId, SimNO and VehicleNO carry caller values.
    ''' Every other text and number column is 1, QueryPWD is 111111, and the service runs from now
    ''' for one year. The insert count is discarded, and a blank terminal ID returns without
    ''' touching the database.
    ''' </summary>
    Public Sub InsertNewVehicle(ByVal myTerminalid As String, ByVal vno As String, ByVal simNo As String, ByVal myconn As SqlConnection)
        Try
            If Trim(myTerminalid).Length = 0 Then
                Return
            End If
            Dim sqlstr As String = ("INSERT INTO Vehicle  " & _
             " (TerminalId, ProductModel, SimNO, VehicleNO, VehicleType, " & _
              "VehicleModel, Owner, OwnerAddress, OwnerMobileTelephone, OwnerPhone1, " & _
              "OwnerPhone2, OwnerPhone3, RegisterTime, EndServerTime, ServerCharge, " & _
              "QueryPWD, EmptyCostOil, HalfCostOil, FullCostOil, VehicleEnableState) " & _
              "VALUES  ('" & SqlSafe(myTerminalid) & "',1,'" & SqlSafe(simNo) & "','" & SqlSafe(vno) & "',1,1,1,1,1,1,1,1,'" & SqlDateText(Now) & "','" & SqlDateText(DateAdd(DateInterval.Year, 1, Now)) & _
              "',1,111111,1,1,1,1)")
            SqlExecuteNonQuery(myconn, sqlstr)
            sqlstr = Nothing
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertNewVehicle")
        End Try
    End Sub


    ''' <summary>
    ''' Returns the inner overload's count, or -1 when opening the connection throws.
    ''' </summary>
    Public Function UpdateVehicleInfo(ByVal vi As ClassVehicleInfo, ByVal dbStr As String) As Integer
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return UpdateVehicleInfo(vi, myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateVehicleInfo")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Every listed column is overwritten from vi, including RegisterTime and EndServerTime, so vi
    ''' must carry all current values, not only the changed ones. Owner is written from GetExtOwner,
    ''' not from the Owner property. OwnerPhone2 and OwnerPhone3 take OwnerId and FaDongJiHao, the
    ''' same pairing the mappers read back.
    ''' </summary>
    Public Function UpdateVehicleInfo(ByVal vi As ClassVehicleInfo, ByVal myConn As SqlConnection) As Integer
        Try
            Dim sqlstr As String = String.Empty
            With vi
                ' Matches the row by TerminalID, not VehicleSN, so a TId changed on vi updates no
                ' row and returns 0; -1 means an exception. VehicleEnableState is always set to
                ' 'True', which SQL Server converts to bit 1. VehicleType goes in as the enum's
                ' number. Decimals become text through the current culture, so its decimal
                ' separator must be one SQL Server reads. The cache is not
                ' touched, and GetVehicleInfoByTid with forceUpdateFromDB refreshes it.
                sqlstr = "UPDATE    Vehicle " & _
                         "SET ProductModel = '" & SqlSafe(.GongSi) & "', SimNO = '" & SqlSafe(.SimNo) & "', VehicleNO = '" & SqlSafe(.VehicleNO) & "', " & _
                         "VehicleType = '" & .VehicleType & "', VehicleModel = '" & SqlSafe(.CheJiaoHao) & "', Owner = '" & _
                         SqlSafe(.GetExtOwner) & "', OwnerAddress = '" & SqlSafe(.OwnerAddress) & "', OwnerMobileTelephone = '" & SqlSafe(.OwnerMobileTelephone) & _
                         "', OwnerPhone1 = '" & SqlSafe(.OwnerPhone1) & "',OwnerPhone2 = '" & SqlSafe(.OwnerId) & "', OwnerPhone3 = '" & SqlSafe(.FaDongJiHao) & "', " & _
                         "RegisterTime = '" & SqlDateText(.RegisterTime) & "', EndServerTime = '" & SqlDateText(.endSerVerTime) & "',ServerCharge = " & .SerVerCharge & ", " & _
                         "QueryPWD = '" & SqlSafe(.QueryPwd) & "', EmptyCostOil =" & .emptyCostOil & ", HalfCostOil = " & .halfCostOil & ", FullCostOil = " & _
                         .fullCostOil & ", VehicleEnableState = '" & True & "' WHERe TerminalID = '" & SqlSafe(.TId) & "'"
            End With
            Return SqlExecuteNonQuery(myConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateVehicleInfo")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' A cache hit returns the cached object at once and ignores isContainsGroup and csn, so the
    ''' object may lack group fields if it was loaded without them. On a miss, or with
    ''' forceUpdateFromDB, the row is read from the database. With isContainsGroup, the row must
    ''' belong to a group of center csn, or Nothing comes back. A freshly read object is cached only
    ''' when the vsn was absent. A forced read of a cached vsn returns the new object and leaves the
    ''' old one in the cache.
    ''' </summary>
    Public Function GetVehicleInfoByVsn(ByVal vsn As Integer, ByVal dbStr As String, _
                                        ByVal forceUpdateFromDB As Boolean, ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            ' result records whether the vsn was cached before the read. It is used below to
            ' decide whether to sync.
            Dim result As Boolean = vehicleInfoList.ContainsKey(vsn)
            If Not forceUpdateFromDB Then
                If result Then
                    Return vehicleInfoList(vsn)
                End If
            End If
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Dim vi As ClassVehicleInfo = GetVehicleInfoFromDB(myConn, vsn, isContainsGroup, csn, "GetVehicleInfoByVsn")
                If vi IsNot Nothing Then
                    If Not result Then
                        SyncVehicleInfoList(vi)
                    End If
                    Return vi
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByVsn")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Follows the same rules as the dbStr overload, but on a connection the caller opened and
    ''' still owns.
    ''' </summary>
    Public Function GetVehicleInfoByVsn(ByVal vsn As Integer, ByVal sqlConn As SqlConnection, _
                                        ByVal forceUpdateFromDB As Boolean, ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Dim result As Boolean = vehicleInfoList.ContainsKey(vsn)
            If Not forceUpdateFromDB Then
                If result Then
                    Return vehicleInfoList(vsn)
                End If
            End If
            Dim vi As ClassVehicleInfo = GetVehicleInfoFromDB(sqlConn, vsn, isContainsGroup, csn, "GetVehicleInfoByVsn1")
            If vi IsNot Nothing Then
                If Not result Then
                    SyncVehicleInfoList(vi)
                End If
                Return vi
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByVsn")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Looks in the Vno table with vno exactly as given, while the database query trims it. Unlike
    ''' GetVehicleInfoByVsn, every object read here is synced, so a forced read replaces the cached
    ''' entries under its Vsn, TId and VehicleNO. With isContainsGroup, the vehicle must sit under
    ''' center csn. The default csn of 0 is sent into that query as is.
    ''' </summary>
    Public Function GetVehicleInfoByVno(ByVal vno As String, ByVal dbStr As String, _
                                        ByVal forceUpdateFromDB As Boolean, Optional ByVal isContainsGroup As Boolean = False, Optional ByVal csn As Integer = 0) As ClassVehicleInfo
        Try
            Dim vi As ClassVehicleInfo = GetVehicleInfoIndexFromInfoListVno(vno)
            If Not forceUpdateFromDB Then
                If vi IsNot Nothing Then
                    Return vi
                End If
            End If
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                vi = GetVehicleInfoFromDBByVno(myConn, vno, isContainsGroup, csn)
                If vi IsNot Nothing Then
                    SyncVehicleInfoList(vi)
                    Return vi
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByVno")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps the SIM search in a connection opened and disposed here.
    ''' </summary>
    Public Function GetVehicleInfoBySIM(ByVal sim As String, ByVal dbStr As String) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoBySIM(sim, myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoBySIM")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches for the trimmed sim as a substring of SimNO, so an empty sim lists every vehicle.
    ''' Results bypass the cache and may include several vehicles whose SIM numbers share those
    ''' digits.
    ''' </summary>
    Public Function GetVehicleInfoBySIM(ByVal sim As String, ByVal sqlconn As SqlConnection) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "select * from vehicle where simno like '%" & SqlSafe(Trim(sim)) & "%'"
            Using sdr As SqlDataReader = SqlGetReader(sqlconn, sqlstr, "GetVehicleInfoBySIM")
                Dim vehicleList As List(Of ClassVehicleInfo)
                Dim amap As ClassVehicleInfo
                vehicleList = New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        vehicleList.Add(amap)
                    End If
                Loop
                Return vehicleList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoBySIM")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Same lookup as the dbStr overload on the caller's open connection. isContainsGroup and csn
    ''' are required here.
    ''' </summary>
    Public Function GetVehicleInfoByVno(ByVal vno As String, ByVal sqlConn As SqlConnection, _
                                         ByVal forceUpdateFromDB As Boolean, _
                                         ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Dim vi As ClassVehicleInfo = GetVehicleInfoIndexFromInfoListVno(vno)
            If Not forceUpdateFromDB Then
                If vi IsNot Nothing Then
                    Return vi
                End If
            End If
            vi = GetVehicleInfoFromDBByVno(sqlConn, vno, isContainsGroup, csn)
            If vi IsNot Nothing Then
                SyncVehicleInfoList(vi)
                Return vi
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByVno")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The tid is looked up in the Tid table as passed, and that table is keyed by trimmed
    ''' TerminalID values. On a miss or a forced read, the row is loaded and all three keys are
    ''' resynced to the new object. The log source text records an empty src part followed by the
    ''' tid.
    ''' </summary>
    Public Function GetVehicleInfoByTid(ByVal tid As String, ByVal dbStr As String, _
                                        Optional ByVal forceUpdateFromDB As Boolean = False, Optional ByVal isContainsGroup As Boolean = False, Optional ByVal csn As Integer = 0) As ClassVehicleInfo
        Try
            Dim vi As ClassVehicleInfo = GetVehicleInfoIndexFromInfoList(tid)
            If Not forceUpdateFromDB Then
                If vi IsNot Nothing Then
                    Return vi
                End If
            End If
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                ' Passing a String tid selects the terminal-ID overload of GetVehicleInfoFromDB,
                ' not the Integer vsn one.
                vi = GetVehicleInfoFromDB(myConn, tid, isContainsGroup, csn, String.Format("GetVehicleInfoByTid,src:{0},tid:{1}", "", tid))
                If vi IsNot Nothing Then
                    SyncVehicleInfoList(vi)
                    Return vi
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByTid122")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes vi under its Vsn, TId and VehicleNO and overwrites any object already there, so on
    ''' each key the newest read wins. Old keys of a vehicle whose TId or VehicleNO changed are not
    ''' removed. Nothing is ignored, which lets InitVehicleList pass along rows the mapper rejected.
    ''' A Nothing key makes the Hashtable throw ArgumentNullException, and the entries already
    ''' written stay in place.
    ''' </summary>
    Private Sub SyncVehicleInfoList(ByVal vi As ClassVehicleInfo)
        If vi IsNot Nothing Then
            vehicleInfoList(vi.Vsn) = vi
            vehicleInfoListByTid(vi.TId) = vi
            vehicleInfoListByVno(vi.VehicleNO) = vi
        End If
    End Sub

    ''' <summary>
    ''' Same path as the dbStr overload, using the caller's connection and a fixed log source text.
    ''' </summary>
    Public Function GetVehicleInfoByTid(ByVal tid As String, ByVal myconn As SqlConnection, _
                                         ByVal forceUpdateFromDB As Boolean, ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Dim vi As ClassVehicleInfo = GetVehicleInfoIndexFromInfoList(tid)
            If Not forceUpdateFromDB Then
                If vi IsNot Nothing Then
                    Return vi
                End If
            End If

            vi = GetVehicleInfoFromDB(myconn, tid, isContainsGroup, csn, "GetVehicleInfoByTid11")
            If vi IsNot Nothing Then
                SyncVehicleInfoList(vi)
                Return vi
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoByTid111")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the Vno table directly. A missing key gives Nothing. A Nothing vno makes the Hashtable
    ''' throw, which is logged here and also gives Nothing.
    ''' </summary>
    Public Function GetVehicleInfoIndexFromInfoListVno(ByVal vno As String) As ClassVehicleInfo
        Try
            Return vehicleInfoListByVno(vno)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoIndexFromInfoListVno")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the Tid table directly, with the same missing-key and Nothing-key results as the Vno
    ''' lookup above.
    ''' </summary>
    Public Function GetVehicleInfoIndexFromInfoList(ByVal tid As String) As ClassVehicleInfo
        Try
            Return vehicleInfoListByTid(tid)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoIndexFromInfoList")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a connection only for the truncate and returns -1 if the open fails.
    ''' </summary>
    Public Function DeleteVehicleInfoTmp(ByVal dbStr As String) As Integer
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return DeleteVehicleInfoTmp(myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteVehicleInfoTmp")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Empties VehicleTmp completely, with no filter. The Vehicle table and the cache are
    ''' untouched.
    ''' </summary>
    Public Function DeleteVehicleInfoTmp(ByVal myConn As SqlConnection) As Integer
        Try
            Dim sqlstr = "truncate table vehicleTmp"
            Return SqlExecuteNonQuery(myConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteVehicleInfoTmp")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Wraps the VehicleTmp read in a connection of its own.
    ''' </summary>
    Public Function GetVehicleInfoTmpListFromDB(ByVal dbStr As String) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoTmpListFromDB(myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoTmpListFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads every VehicleTmp row with the Vehicle column set plus oprState, which is copied into
    ''' OprState. A NULL or out-of-range oprState makes CByte throw outside the mapper's own catch.
    ''' That stops the loop, and the whole call returns Nothing instead of a partial list.
    ''' </summary>
    Public Function GetVehicleInfoTmpListFromDB(ByVal myConn As SqlConnection) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "SELECT * FROM   VehicleTmp"
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoTmpListFromDB")
                sqlstr = Nothing
                Dim vehicleList As New List(Of ClassVehicleInfo)
                Dim amap As ClassVehicleInfo
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        amap.OprState = CByte(sdr("oprState"))
                        vehicleList.Add(amap)
                    End If
                Loop
                Return vehicleList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoTmpListFromDB")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Opens and disposes a connection around the substring search.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByTidLike(ByVal dbStr As String, ByVal tid As String, _
                                                  ByVal isContainsGroup As Boolean, ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDBByTidLike(myConn, tid, isContainsGroup, csn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByTidLike")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches for tid anywhere in the terminal ID, untrimmed. With isContainsGroup, the query
    ''' also limits the rows to center csn and adds group name, ID and belongto, which the mapper
    ''' reads only under the same flag. A vehicle in two groups of that center appears twice,
    ''' because DISTINCT cannot merge rows whose group columns differ.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByTidLike(ByVal myConn As SqlConnection, ByVal tid As String, _
                                                  ByVal isContainsGroup As Boolean, ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "SELECT     Vehicle.* FROM   Vehicle  where terminalid like '%" & SqlSafe(tid) & "%'"
            If isContainsGroup Then
                sqlstr = "Select  DISTINCT  Vehicle.*, GroupInfo.GroupName ,groupinfo.groupid ,groupinfo.belongto" & _
                         " FROM _Grouping" & _
                         " INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID" & _
                         " AND _Grouping.CenterSN = GroupInfo.CenterSN" & _
                         " INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN " & _
                         "  where Vehicle.terminalid like '%" & SqlSafe(tid) & "%' and GroupInfo.CenterSN=" & csn
            End If
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDBByTidLike")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                ' This local list hides the cache field of the same name inside this method, so
                ' nothing here touches the cache.
                Dim vehicleInfoList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If amap IsNot Nothing Then
                        vehicleInfoList.Add(amap)
                    End If
                Loop
                Return vehicleInfoList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByTidLike")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads one vehicle by its serial number. With isContainsGroup, the row must join a group of
    ''' center csn. The loop returns the first row the mapper accepts and skips rejected ones. With
    ''' several groups in the center, the row returned is whichever the server sends first, since
    ''' there is no ORDER BY. Nothing means no usable row or an exception.
    ''' </summary>
    Public Function GetVehicleInfoFromDB(ByVal myConn As SqlConnection, ByVal vsn As Integer, _
                                         ByVal isContainsGroup As Boolean, ByVal csn As Integer, ByVal src As String) As ClassVehicleInfo
        Try
            Dim sqlstr As String = "SELECT     Vehicle.* FROM   Vehicle  where vehiclesn=" & vsn & ""
            If isContainsGroup Then
                sqlstr = "Select  DISTINCT  Vehicle.*, GroupInfo.GroupName ,groupinfo.groupid ,groupinfo.belongto" & _
                    " FROM _Grouping" & _
                    " INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID" & _
                    " AND _Grouping.CenterSN = GroupInfo.CenterSN" & _
                    " INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN " & _
                    "  where Vehicle.vehiclesn=" & vsn & " and GroupInfo.CenterSN=" & csn
            End If
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDB")
                sqlstr = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        Return vi
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches the trimmed vno exactly, and otherwise follows the same first-usable-row rule as
    ''' GetVehicleInfoFromDB. When several vehicles share one number, only one of them is returned.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVno(ByVal myConn As SqlConnection, ByVal vno As String, _
                                        ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Dim sqlstr As String = "SELECT     Vehicle.* FROM   Vehicle  where vehicleno='" & SqlSafe(Trim(vno)) & "'"
            If isContainsGroup Then
                sqlstr = "Select  DISTINCT  Vehicle.*, GroupInfo.GroupName ,groupinfo.groupid ,groupinfo.belongto" & _
                    " FROM _Grouping" & _
                    " INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID" & _
                    " AND _Grouping.CenterSN = GroupInfo.CenterSN" & _
                    " INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
                    "  where  vehicleno='" & SqlSafe(Trim(vno)) & "' and GroupInfo.CenterSN=" & csn
            End If
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDBByVno")
                sqlstr = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        Return vi
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVno")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Connection-owning form of the exact vehicle-number lookup. The cache is neither read nor
    ''' written.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVno(ByVal dbStr As String, ByVal vno As String, _
                                       ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDBByVno(myConn, vno, isContainsGroup, csn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVno")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists vehicles of center csn whose service ends fewer than endDays calendar days from today,
    ''' including expired ones, which give negative differences. Example: with endDays 30, an end 29
    ''' days ahead is listed, an end 30 days ahead is not, and one that ended last week is.
    ''' GroupInfo is joined on GroupID alone and there is no DISTINCT, so a vehicle in several
    ''' groups gives several entries.
    ''' </summary>
    Public Function GetVehicleInfoListEndServiceFromDB(ByVal myConn As SqlConnection, _
                                    ByVal endDays As Integer, ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = " SELECT Vehicle.*, GroupInfo.GroupID, GroupInfo.GroupName, Groupinfo.belongto " & _
                                    " FROM         Vehicle INNER JOIN  _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                                    " GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID " & _
                                    " WHERE     (datediff(day,getdate(),Vehicle.endservertime)<" & endDays & ")" & _
                                    " and _Grouping.centersn=" & csn
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoListEndServiceFromDB")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                Dim vehicleInfoList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, True)
                    If amap IsNot Nothing Then
                        vehicleInfoList.Add(amap)
                    End If
                Loop
                Return vehicleInfoList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoListEndServiceFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens its own connection and returns Nothing if that fails.
    ''' </summary>
    Public Function GetVehicleInfoListEndServiceFromDB(ByVal dbStr As String, _
                                                       ByVal endDays As Integer, ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoListEndServiceFromDB(myConn, endDays, csn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoListEndServiceFromDB")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists vehicles of center csn whose number contains the trimmed vno, with group fields
    ''' mapped, giving one entry per group the vehicle sits in. An empty vno lists the whole center.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVnoLike(ByVal myConn As SqlConnection, ByVal vno As String, _
                                                  ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = " SELECT Vehicle.*, GroupInfo.GroupID, GroupInfo.GroupName, Groupinfo.belongto " & _
                                    " FROM         Vehicle INNER JOIN  _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                                    " GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID " & _
                                    " WHERE     (Vehicle.VehicleNO LIKE '%" & SqlSafe(Trim(vno)) & "%') and _Grouping.centersn=" & csn

            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDBByVnoLike")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                Dim vehicleInfoList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, True)
                    If amap IsNot Nothing Then
                        vehicleInfoList.Add(amap)
                    End If
                Loop
                Return vehicleInfoList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVnoLike")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Connection-owning form of the center-limited number search.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVnoLike(ByVal dbStr As String, ByVal vno As String, _
                                                       ByVal csn As Integer) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDBByVnoLike(myConn, vno, csn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVnoLike")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Runs the same substring search over the whole Vehicle table, with no center or group limit
    ''' and so no group fields.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVnoLike(ByVal myConn As SqlConnection, ByVal vno As String) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = " SELECT  Vehicle.*  FROM         Vehicle  WHERE     (Vehicle.VehicleNO LIKE '%" & SqlSafe(Trim(vno)) & "%') "

            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDBByVnoLike")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                Dim vehicleInfoList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        vehicleInfoList.Add(amap)
                    End If
                Loop
                Return vehicleInfoList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVnoLike")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Connection-owning form of the unlimited number search.
    ''' </summary>
    Public Function GetVehicleInfoFromDBByVnoLike(ByVal dbStr As String, ByVal vno As String) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDBByVnoLike(myConn, vno)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBByVnoLike")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists enabled vehicles whose service has not ended and that are named neither in
    ''' FiveData.Gps_Num nor in FiveData.Car_Card_Number by a row whose currentState is not 2. A
    ''' FiveData row in state 2 does not exclude a vehicle. Unlike vehicleAddtional, the end check
    ''' here compares full date and time with GETDATE().
    ''' </summary>
    Public Function GetVehicleInfoFromDBNotBindForZenriRen(ByVal myConn As SqlConnection) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = "SELECT * FROM dbo.Vehicle " & _
                " WHERE     (VehicleEnableState = 1) AND (EndServerTime > GETDATE()) AND (TerminalID NOT IN " & _
                " (SELECT     Gps_Num FROM dbo.FiveData WHERE      (currentState <> 2))) AND (VehicleNO NOT IN " & _
                " (SELECT     Car_Card_Number FROM dbo.FiveData WHERE (currentState <> 2)))"
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDBNotBindForZenriRen")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                Dim vehicleInfoList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, False)
                    If amap IsNot Nothing Then
                        If amap IsNot Nothing Then
                            vehicleInfoList.Add(amap)
                        End If
                    End If
                Loop
                Return vehicleInfoList
            End Using


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBNotBindForZenriRen")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens and disposes a connection around the FiveData-based query.
    ''' </summary>
    Public Function GetVehicleInfoFromDBNotBindForZenriRen(ByVal dbStr As String) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDBNotBindForZenriRen(myConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDBNotBindForZenriRen")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks up a terminal ID exactly. Without isContainsGroup, it reads any vehicle with that ID
    ''' and logs src on each call, which shows which caller went to the database. With the flag, the
    ''' vehicle must be grouped under center csn. As in the vsn overload, the first usable row wins.
    ''' </summary>
    Public Function GetVehicleInfoFromDB(ByVal myConn As SqlConnection, ByVal tid As String, ByVal isContainsGroup As Boolean, _
                                                 ByVal csn As Integer, ByVal src As String) As ClassVehicleInfo
        Try
            Dim sqlstr As String = String.Empty
            If isContainsGroup Then
                sqlstr = "Select  DISTINCT  Vehicle.*, GroupInfo.GroupName ,groupinfo.groupid ,groupinfo.belongto" & _
                    " FROM _Grouping" & _
                    " INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID" & _
                    " AND _Grouping.CenterSN = GroupInfo.CenterSN" & _
                    " INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
                    " where terminalid='" & SqlSafe(tid) & "' and GroupInfo.CenterSN=" & csn
            Else
                sqlstr = "Select  DISTINCT  Vehicle.* from vehicle" & _
                    " where terminalid='" & SqlSafe(tid) & "'"
                ' Written for every ungrouped lookup, so callers that force database reads add one
                ' log entry per call.
                My.Application.Log.WriteEntry("GetVehicleInfoFromDB callSrc:" & src)
            End If
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleInfoFromDB")
                sqlstr = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        Return vi
                    End If
                Loop
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Passes its own method name as src, so its calls show up under that name in the log.
    ''' </summary>
    Public Function GetVehicleInfoFromDB(ByVal dbStr As String, ByVal tid As String, ByVal isContainsGroup As Boolean, ByVal csn As Integer) As ClassVehicleInfo
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetVehicleInfoFromDB(myConn, tid, isContainsGroup, csn, "GetVehicleInfoFromDB")
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfoFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists vehicles of center csn whose service has already ended, but no more than
    ''' endServiceMonth months ago. A window exists only for a negative value: with -3, the end time
    ''' must lie between three months ago and now. With 0 or more, the end would have to be at or
    ''' before now and also after a point at or past now, so nothing matches. The mapper reads
    ''' GroupName, GroupID and belongto from the GroupInfo.* columns.
    ''' </summary>
    Public Function GetEndServiceVehicleFromDB(ByVal sqlConn As SqlConnection, ByVal csn As Integer, ByVal endServiceMonth As Integer) As List(Of ClassVehicleInfo)
        Try
            Dim sqlstr As String = String.Empty
            sqlstr = "SELECT Vehicle.*, GroupInfo.* " & _
                " FROM  Vehicle INNER JOIN " & _
                " _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN " & _
                " GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID " & _
                " WHERE (Vehicle.EndServerTime <= GETDATE()) AND (Vehicle.EndServerTime > DATEADD(month, " & endServiceMonth & ", GETDATE()))" & _
                " AND (_Grouping.CenterSN = " & csn & ")"
            Using sdr As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "GetEndServiceVehicleFromDB")
                sqlstr = Nothing
                Dim amap As ClassVehicleInfo
                Dim vehicleList As New List(Of ClassVehicleInfo)
                Do While sdr.Read()
                    amap = GetVehicleInfoFromReader(sdr, True)
                    If amap IsNot Nothing Then
                        vehicleList.Add(amap)
                    End If
                Loop
                Return vehicleList
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEndServiceVehicleFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens its own connection for the ended-service query.
    ''' </summary>
    Public Function GetEndServiceVehicleFromDB(ByVal dbStr As String, ByVal csn As Integer, ByVal endServiceMonth As Integer) As List(Of ClassVehicleInfo)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return GetEndServiceVehicleFromDB(myConn, csn, endServiceMonth)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEndServiceVehicleFromDB")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Rebuilds the cache on a connection of its own. A failure to open the connection is logged
    ''' here and leaves the cache as it was.
    ''' </summary>
    Public Sub InitVehicleList(ByVal dbStr As String, ByVal isContainsGroup As Boolean)
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                InitVehicleList(myConn, isContainsGroup)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InitVehicleList")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole cache in one pass over the database. With isContainsGroup, the rows of
    ''' getVehicleinfo must carry GroupName, GroupID and belongto. Without it, every Vehicle row is
    ''' loaded with no group fields. Rows the mapper rejects are skipped. When two rows share a key,
    ''' the later one stays, so a vehicle returned once per group ends up cached with the group of
    ''' its last row.
    ''' </summary>
    Public Sub InitVehicleList(ByVal myConn As SqlConnection, ByVal isContainsGroup As Boolean)
        Try
            ' The tables are cleared inside the lock, so other writers of vehicleInfoList wait
            ' until the loop ends. The lock is the SyncRoot of vehicleInfoList
            ' only. It holds back other writers of that table, but not readers and not the Tid and
            ' Vno tables. An exception stops the load and keeps only the rows read so far.
            SyncLock vehicleInfoList.SyncRoot
                vehicleInfoList.Clear()
                vehicleInfoListByTid.Clear()
                vehicleInfoListByVno.Clear()
                If isContainsGroup Then
                    Using sqlcomm As New SqlCommand
                        With sqlcomm
                            ' CommandType stays at its default of Text. SQL Server runs a lone
                            ' procedure name at the start of a batch as a call to that procedure.
                            .CommandText = "getVehicleinfo"
                            .Connection = myConn
                            Using sdr As SqlDataReader = .ExecuteReader()
                                Dim amap As ClassVehicleInfo
                                Do While sdr.Read
                                    amap = GetVehicleInfoFromReader(sdr, True)
                                    SyncVehicleInfoList(amap)
                                Loop
                            End Using
                        End With
                    End Using
                Else
                    Dim sqlstr As String = "select * from vehicle"
                    Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "InitVehicleList")
                        Dim amap As ClassVehicleInfo
                        Do While sdr.Read()
                            amap = GetVehicleInfoFromReader(sdr, False)
                            SyncVehicleInfoList(amap)
                        Loop
                    End Using
                End If
            End SyncLock
            ' The count is read after the lock is released, so it may already include changes made
            ' by other threads.
            My.Application.Log.WriteEntry(String.Format("init vehicleinfo ok,total{0}", vehicleInfoList.Count))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByCentersn1")
        End Try
    End Sub

    ''' <summary>
    ''' Like the other dbStr overloads, this one logs a failure and returns Nothing.
    ''' </summary>
    Public Function GetVehicleListByCentersnGid(ByVal centerSn As Integer, ByVal db As String, ByVal gid As Integer, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(db)
                sqlconn.Open()
                Return GetVehicleListByCentersnGid(centerSn, sqlconn, gid, isContainsGroup, isContainsOverDate)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByCentersnGid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists vehicles in group gid of center centerSn, ordered by terminal ID. Disabled and expired
    ''' vehicles are hidden through vehicleAddtional unless isContainsOverDate is set. The grouped
    ''' form selects GroupInfo.* ahead of Vehicle.*, joins GroupInfo on GroupID only, and takes the
    ''' center and group limits from _Grouping. An empty list means no match, and Nothing means an
    ''' exception.
    ''' </summary>
    Public Function GetVehicleListByCentersnGid(ByVal centerSn As Integer, ByVal myConn As SqlConnection, ByVal gid As Integer, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Dim vehicleList As New List(Of ClassVehicleInfo)
            Dim sqlwhere As String = " order by vehicle.terminalid asc "
            Dim sqlstr As String = ("SELECT     Vehicle.*   FROM   Vehicle INNER JOIN  _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN where _grouping.centersn= " & centerSn & " and _grouping.groupid=" & gid)
            If isContainsGroup Then
                sqlstr = "SELECT     GroupInfo.* , Vehicle.*   FROM  _Grouping INNER JOIN " & _
        " GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID INNER JOIN " & _
        " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
        "  WHERE     _Grouping.CenterSN = " & centerSn & " and _grouping.groupid=" & gid
            End If
            If Not isContainsOverDate Then
                ' Must be appended before sqlwhere, because vehicleAddtional extends the WHERE
                ' clause and the ORDER BY has to come last.
                sqlstr &= vehicleAddtional
            End If
            sqlstr &= sqlwhere

            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleListByCentersnGid")
                sqlstr = Nothing
                sqlwhere = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        vehicleList.Add(vi)
                    End If
                Loop
            End Using
            Return vehicleList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByCentersnGid")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same as GetVehicleListByCentersnGid without the group limit. A vehicle in several groups of
    ''' the center gives one entry per group, since there is no DISTINCT.
    ''' </summary>
    Public Function GetVehicleListByCentersn(ByVal centerSn As Integer, ByVal myConn As SqlConnection, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Dim vehicleList As New List(Of ClassVehicleInfo)
            Dim sqlstr As String
            Dim sqlwhere As String = " order by vehicle.terminalid asc "
            sqlstr = ("SELECT     Vehicle.*   FROM   Vehicle INNER JOIN  _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN where _grouping.centersn= " & centerSn)
            If isContainsGroup Then
                sqlstr = "SELECT     GroupInfo.* , Vehicle.*   FROM  _Grouping INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID INNER JOIN " & _
                    " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN " & _
                    " WHERE     (_Grouping.CenterSN = " & centerSn & ") "
            End If
            If Not isContainsOverDate Then
                sqlstr &= vehicleAddtional
            End If
            sqlstr &= sqlwhere
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleListByCentersn")
                sqlstr = Nothing
                sqlwhere = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        vehicleList.Add(vi)
                    End If
                Loop
            End Using
            Return vehicleList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByCentersn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens and disposes a connection around the center listing.
    ''' </summary>
    Public Function GetVehicleListByCentersn(ByVal centerSn As Integer, ByVal dbStr As String, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetVehicleListByCentersn(centerSn, sqlconn, isContainsGroup, isContainsOverDate)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByCentersn")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' tidLike is a raw LIKE pattern, so the caller supplies the wildcards and only quotes are
    ''' doubled. tidLen limits the length of terminalid, and LEN counts it without trailing spaces.
    ''' Example: tidLen 12 with the pattern 13% returns 12-character IDs that start with 13.
    ''' </summary>
    Public Function GetVehicleListByTidLike(ByVal myConn As SqlConnection, ByVal tidLen As Integer, ByVal tidLike As String) As List(Of ClassVehicleInfo)
        Try
            Dim vehicleList As New List(Of ClassVehicleInfo)
            Dim sqlstr As String = "SELECT  *   FROM   Vehicle where len(terminalid)=" & tidLen & " and terminalid like '" & SqlSafe(tidLike) & "'"
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleListByTidLike")
                sqlstr = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, False)
                    If vi IsNot Nothing Then
                        vehicleList.Add(vi)
                    End If
                Loop
            End Using
            Return vehicleList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByTidLike")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Connection-owning form of the length-and-pattern search.
    ''' </summary>
    Public Function GetVehicleListByTidLike(ByVal dbStr As String, ByVal tidLen As Integer, ByVal tidLike As String) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetVehicleListByTidLike(sqlconn, tidLen, tidLike)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByTidLike")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists vehicles grouped under any center that has a UserInfo row with this UserName, filtered
    ''' and ordered like GetVehicleListByCentersn. A vehicle in several groups, or a center joined
    ''' by several UserInfo rows with that name, gives repeated entries.
    ''' </summary>
    Public Function GetVehicleListByUsername(ByVal userName As String, ByVal myConn As SqlConnection, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Dim vehicleList As New List(Of ClassVehicleInfo)
            Dim sqlstr As String
            Dim sqlwhere As String = " order by vehicle.terminalid asc "
            sqlstr = ("SELECT     Vehicle.*   FROM   _Grouping INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
            " INNER JOIN UserInfo ON _Grouping.CenterSN = UserInfo.Centersn WHERE UserInfo.UserName = '" & SqlSafe(userName) & "'")
            If isContainsGroup Then
                sqlstr = "SELECT     GroupInfo.* , Vehicle.*   FROM  _Grouping INNER JOIN  GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID INNER JOIN " & _
                    " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN INNER JOIN UserInfo ON _Grouping.CenterSN = UserInfo.Centersn " & _
                    " WHERE     (UserInfo.UserName = '" & SqlSafe(userName) & "') "
            End If
            If Not isContainsOverDate Then
                sqlstr &= vehicleAddtional
            End If
            sqlstr &= sqlwhere
            Using sdr As SqlDataReader = SqlGetReader(myConn, sqlstr, "GetVehicleListByUsername")
                sqlstr = Nothing
                sqlwhere = Nothing
                Dim vi As ClassVehicleInfo
                Do While sdr.Read()
                    vi = GetVehicleInfoFromReader(sdr, isContainsGroup)
                    If vi IsNot Nothing Then
                        vehicleList.Add(vi)
                    End If
                Loop
            End Using
            Return vehicleList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByUsername")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens and disposes a connection around the user-name listing.
    ''' </summary>
    Public Function GetVehicleListByUsername(ByVal userName As String, ByVal dbStr As String, ByVal isContainsGroup As Boolean, Optional ByVal isContainsOverDate As Boolean = False) As List(Of ClassVehicleInfo)
        Try
            Using sqlconn As New SqlConnection(dbStr)
                sqlconn.Open()
                Return GetVehicleListByUsername(userName, sqlconn, isContainsGroup, isContainsOverDate)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleListByUsername")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a DataRow the way GetVehicleInfoFromReader maps a reader row, with two differences:
    ''' MemoInfo is never set, and ServerCharge goes through isIntDbNull. VehicleSN and TerminalID
    ''' are read without null checks, so a NULL in either throws, is logged, and gives Nothing.
    ''' </summary>
    Public Function GetVehicleInfoFromPRow(ByVal prow As DataRow, ByVal isContainsGroupName As Boolean) As ClassVehicleInfo
        Try
            Dim vi As New ClassVehicleInfo
            With vi
                .Vsn = CInt(prow("vehiclesn"))
                .TId = Trim(CStr(prow("TerminalID")))
                .GongSi = isStrDbNull(prow, "ProductModel")
                .SimNo = isStrDbNull(prow, "SimNO")
                .VehicleNO = isStrDbNull(prow, "VehicleNO")
                .VehicleType = CType(isVtypeDbNull(prow), EnumCarTypeCn)
                .CheJiaoHao = isStrDbNull(prow, "VehicleModel")
                .Owner = isStrDbNull(prow, "Owner")
                If .Owner IsNot Nothing Then
                    ' Owner may pack extra fields separated by '*'. The text before the first '*'
                    ' is the owner, then BaoXian, then CarModel and CarColor when there are at
                    ' least four parts. Example: A*True*B*C gives owner A, BaoXian True, CarModel
                    ' B and CarColor C, while A*x gives owner A and BaoXian False.
                    If .Owner.Contains("*") = True Then
                        Dim parts() As String = vi.Owner.Split("*")
                        .Owner = parts(0)
                        ' The Contains check guarantees at least two parts, so parts(1) exists.
                        ' Only a failed Boolean conversion reaches this catch.
                        Try
                            .BaoXian = CBool(parts(1))
                        Catch ex As Exception
                            .BaoXian = False
                        End Try
                        If parts.Length > 3 Then
                            .CarModel = parts(2)
                            .CarColor = parts(3)
                        End If
                    End If
                End If
                .OwnerAddress = isStrDbNull(prow, "OwnerAddress")
                .OwnerMobileTelephone = isStrDbNull(prow, "OwnerMobileTelephone")
                .OwnerPhone1 = isStrDbNull(prow, "OwnerPhone1")
                .OwnerId = isStrDbNull(prow, "OwnerPhone2")
                .FaDongJiHao = isStrDbNull(prow, "OwnerPhone3")

                .QueryPwd = isStrDbNull(prow, "QueryPWD")
                .RegisterTime = isDateDbNull(prow, "RegisterTime")
                .endSerVerTime = isDateDbNull(prow, "EndServerTime")
                .SerVerCharge = isIntDbNull(prow, "ServerCharge")
                .emptyCostOil = isDecimalDbNull(prow, "EmptyCostOil")
                .halfCostOil = isDecimalDbNull(prow, "HalfCostOil")
                .fullCostOil = isDecimalDbNull(prow, "FullCostOil")
                .VehicleEnableState = isBooleanDbNull(prow, "VehicleEnableState")
                If isContainsGroupName Then
                    .groupName = isStrDbNull(prow, "GroupName")
                    .GroupID = isIntDbNull(prow, "GroupID")
                    .BelongsTo = isIntDbNull(prow, "belongto")
                End If
            End With
            Return vi
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetvehcleInfoFromProw")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Being Shared, it can be called without a manager instance. It reads columns by name, so the
    ''' query must return the Vehicle columns and, when isContainsGroupName is True, GroupName,
    ''' GroupID and belongto. A missing column makes the reader throw IndexOutOfRangeException,
    ''' which is logged and gives Nothing, and callers skip Nothing. ProductModel fills GongSi,
    ''' VehicleModel fills CheJiaoHao, OwnerPhone2 fills OwnerId and OwnerPhone3 fills FaDongJiHao,
    ''' the same pairing that UpdateVehicleInfo and InsertVehicle write.
    ''' </summary>
    Public Shared Function GetVehicleInfoFromReader(ByVal reader As SqlDataReader, ByVal isContainsGroupName As Boolean) As ClassVehicleInfo
        Try
            Dim vi As New ClassVehicleInfo
            With vi
                .Vsn = CInt(reader("vehiclesn"))
                ' TerminalID is trimmed here, and that trimmed value becomes the Tid cache key. A
                ' NULL TerminalID makes CStr throw, so such a row is rejected.
                .TId = Trim(CStr(reader("TerminalID")))
                .GongSi = isStrDbNull(reader, "ProductModel")
                .SimNo = isStrDbNull(reader, "SimNO")
                .VehicleNO = isStrDbNull(reader, "VehicleNO")
                .VehicleType = CType(isVtypeDbNull(reader), EnumCarTypeCn)
                .CheJiaoHao = isStrDbNull(reader, "VehicleModel")
                .Owner = isStrDbNull(reader, "Owner")
                If .Owner IsNot Nothing Then
                    ' Uses the same packing as GetVehicleInfoFromPRow, plus a fifth part that
                    ' becomes MemoInfo. Example: A*False*B*C*D sets MemoInfo to D, and any parts
                    ' after the fifth are dropped.
                    If .Owner.Contains("*") = True Then
                        Dim parts() As String = vi.Owner.Split("*")
                        .Owner = parts(0)
                        Try
                            .BaoXian = CBool(parts(1))
                        Catch ex As Exception
                            .BaoXian = False
                        End Try
                        If parts.Length > 3 Then
                            .CarModel = parts(2)
                            .CarColor = parts(3)
                        End If
                        If parts.Length > 4 Then
                            .MemoInfo = parts(4)
                        End If

                    End If
                End If
                .OwnerAddress = isStrDbNull(reader, "OwnerAddress")
                .OwnerMobileTelephone = isStrDbNull(reader, "OwnerMobileTelephone")
                .OwnerPhone1 = isStrDbNull(reader, "OwnerPhone1")
                .OwnerId = isStrDbNull(reader, "OwnerPhone2")
                .FaDongJiHao = isStrDbNull(reader, "OwnerPhone3")
                .QueryPwd = isStrDbNull(reader, "QueryPWD")
                .RegisterTime = isDateDbNull(reader, "RegisterTime")
                .endSerVerTime = isDateDbNull(reader, "EndServerTime")
                ' ServerCharge is read as a decimal here, while GetVehicleInfoFromPRow reads it as
                ' an integer.
                .SerVerCharge = isDecimalDbNull(reader, "ServerCharge")
                .emptyCostOil = isDecimalDbNull(reader, "EmptyCostOil")
                .halfCostOil = isDecimalDbNull(reader, "HalfCostOil")
                .fullCostOil = isDecimalDbNull(reader, "FullCostOil")
                .VehicleEnableState = isBooleanDbNull(reader, "VehicleEnableState")
                If isContainsGroupName Then
                    .groupName = isStrDbNull(reader, "GroupName")
                    .GroupID = isIntDbNull(reader, "GroupID")
                    .BelongsTo = isIntDbNull(reader, "belongto")
                End If
            End With
            Return vi
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetvehcleInfoFromProw1")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Deletes only the database row; the cached entry stays until Remove(vsn) is called. On an
    ''' exception the function returns -1, unlike the 0 given when no row
    ''' matched. The dbStr overload behaves the same way.
    ''' </summary>
    Public Function DeleteVehicleByVsn(ByVal vsn As Integer, ByVal myCon As SqlConnection) As Integer
        Try
            Dim sqlstr As String = ("DELETE FROM Vehicle WHERE     VehicleSN =  " & vsn)
            Return SqlExecuteNonQuery(myCon, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteVehicleByVsn")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Moves EndServerTime one year later for every vehicle grouped under a center linked to this
    ''' UserName. A vehicle matched through several groups is still updated once by SQL Server's
    ''' UPDATE ... FROM, so it gains one year, not one per group. Exceptions here and in the dbStr
    ''' overload are swallowed without logging and give -1. The cache keeps the old end times.
    ''' </summary>
    Public Function UpdateVehicleEndServerTime(ByVal sqlConn As SqlConnection, ByVal username As String) As Integer
        Try
            Dim sqlstr As String = ("update vehicle set vehicle.endservertime=dateadd( year,1,vehicle.endservertime) " & _
                                    " FROM         UserInfo INNER JOIN _Grouping ON UserInfo.Centersn = _Grouping.CenterSN INNER JOIN " & _
                                    " Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN " & _
                                    " WHERE     (UserInfo.UserName ='" & SqlSafe(username) & "') ")
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
        End Try
        Return -1
    End Function
    Public Function UpdateVehicleEndServerTime(ByVal dbStr As String, ByVal username As String) As Integer
        Try
            Using myConn As New SqlConnection(dbStr)
                myConn.Open()
                Return UpdateVehicleEndServerTime(myConn, username)
            End Using
        Catch ex As Exception

        End Try
        Return -1
    End Function
    Public Function DeleteVehicleByVsn(ByVal vsn As Integer, ByVal dbStr As String) As Integer
        Try
            Using myCon As New SqlConnection(dbStr)
                myCon.Open()
                Return DeleteVehicleByVsn(vsn, myCon)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteVehicleByVsn")
        End Try
        Return -1
    End Function


    ''' <summary>
    ''' Inserts vi as a new row. Every column comes from vi except RegisterTime and EndServerTime,
    ''' which are set to now and one year later regardless of vi's own dates. All values, numbers
    ''' included, are sent as quoted text for SQL Server to convert: VehicleType goes in as its
    ''' number, and VehicleEnableState as True, which becomes bit 1. Vsn is not among the columns
    ''' written, and vi is not cached.
    ''' </summary>
    Public Function InsertVehicle(ByVal vi As ClassVehicleInfo, ByVal sqlConn As SqlConnection) As Integer
        Try
            With vi
                Dim sqlstr As String = ("INSERT INTO Vehicle " & _
               " (TerminalID, ProductModel, SimNO, VehicleNO, VehicleType, " & _
                "VehicleModel, Owner, OwnerAddress, OwnerMobileTelephone, OwnerPhone1, " & _
                "OwnerPhone2, OwnerPhone3, RegisterTime, EndServerTime, ServerCharge, " & _
                "QueryPWD, EmptyCostOil, HalfCostOil, FullCostOil, VehicleEnableState) " & _
                "VALUES ('" & SqlSafe(.TId) & "','" & SqlSafe(.GongSi) & "','" & SqlSafe(.SimNo) & "','" & SqlSafe(.VehicleNO) & "','" & _
                CStr(.VehicleType) & "','" & SqlSafe(.CheJiaoHao) & "','" & SqlSafe(.GetExtOwner) & "','" & _
                SqlSafe(.OwnerAddress) & "','" & SqlSafe(.OwnerMobileTelephone) & "','" & _
                SqlSafe(.OwnerPhone1) & "','" & SqlSafe(.OwnerId) & "','" & SqlSafe(.FaDongJiHao) & "','" & SqlDateText(Now) & "','" & SqlDateText(DateAdd(DateInterval.Year, 1, Now)) & _
                "','" & .SerVerCharge & "','" & SqlSafe(.QueryPwd) & "','" & .emptyCostOil & "','" & .halfCostOil & "','" & _
                .fullCostOil & "','" & True & "')")
                Return SqlExecuteNonQuery(sqlConn, sqlstr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertVehicle")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Returns -1 when opening the connection throws; otherwise it returns the inner overload's
    ''' count.
    ''' </summary>
    Public Function InsertVehicle(ByVal vi As ClassVehicleInfo, ByVal dbStr As String) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return InsertVehicle(vi, sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertVehicle")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside its quoted SQL literal: a'b becomes
    ''' a''b. LIKE wildcards are left as they are, and every caller places the result inside quotes.
    ''' </summary>
    Private Shared Function SqlSafe(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Class
