' Keeps each company's taxi call state and driver positions in memory. A manager hands out one
' company object per ID and can save the whole set to a file or load it back. A company object
' numbers its outgoing calls, stores each call under its number, and keeps the last position
' message for each driver terminal so drivers can be listed or searched by area. A timer, started
' whenever a call is added, ages calls out. Unanswered calls are marked as timed out and announced
' through an event, which the manager raises again for its own listeners, and other stale calls
' are dropped. Event subscriptions are not among the stored values, so loading from the file must
' subscribe the manager to each company again.
Imports WindowsControlLibrary.Voice.ModulePublicFunction
Namespace Voice
'所有手机在线信息由该类管理
Public Class ClassAndroidUdpCompanyManager

    '*****************************************
    Dim comanyHash As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' The table is saved to a file next to the application, and SaveHash passes FileMode.Create so
    ''' each save replaces what the file held before.
    ''' </summary>
    Dim companyHashFile As String = My.Application.Info.DirectoryPath + "\companyHashFile.mem"
    Public Sub SaveHash()
        SaveMemFileFromHashtable(companyHashFile, comanyHash, "ClassAndroidUdpCompanyManager", IO.FileMode.Create)
    End Sub
    Public Sub ReadHash()
        ' If the file cannot be read into a table, the current table is kept unchanged.
        Dim NewHash As Hashtable = ReadMemFile2Hashtable(companyHashFile)
        If NewHash IsNot Nothing Then
            ' Handlers are not part of the saved data, so each loaded company is subscribed again
            ' before the loaded table replaces the current one; without this its timeout events
            ' would reach no listener.
            For Each am As ClassAndroidUdpCompany In NewHash.Values
                AddHandler am.NeedSendTimeOut, AddressOf NeedSendTimeOut
            Next
            comanyHash = NewHash
        End If
    End Sub
    ''' <summary>
    ''' Raises a company's timeout again on the manager, so callers subscribe once here rather than
    ''' on every company.
    ''' </summary>
    Public Sub NeedSendTimeOut(ByVal sender As Object, ByVal cm As ClassAndroidUdpClientCallMsg, ByVal companyID As String)
        RaiseEvent NeedSendTimeOutEvent(sender, cm, companyID)
    End Sub
    Public Event NeedSendTimeOutEvent(ByVal sender As Object, ByVal cm As ClassAndroidUdpClientCallMsg, ByVal companyID As String)

    '根据终端ID返回Call类
    Public Function GetAndroidUdpComany(ByVal companyID As String) As ClassAndroidUdpCompany
        Try
            If comanyHash Is Nothing Then
                My.Application.Log.WriteEntry(String.Format("GetAndroidUdpComany comanyHash is nothing,companyID:{0}", companyID))
                Return Nothing
            End If

            ' A Hashtable returns Nothing for a missing key instead of throwing, and that is what
            ' leads into the create-on-first-use branch.
            Dim comm As ClassAndroidUdpCompany = comanyHash(companyID)
            If comm IsNot Nothing Then
                Return comm
            Else
                ' The first request for an ID creates and registers the company, so later requests
                ' with the same ID get the same instance.
                Dim am = New ClassAndroidUdpCompany() With {.companyId = companyID}
                comanyHash.Add(companyID, am)
                ' Removing before adding leaves exactly one subscription on the new company.
                RemoveHandler am.NeedSendTimeOut, AddressOf NeedSendTimeOut
                AddHandler am.NeedSendTimeOut, AddressOf NeedSendTimeOut
                Return am
            End If
        Catch ex As Exception
            ' Any failure is logged and the function falls through to return Nothing, so callers
            ' must check the result.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAndroidUdpComany" & ex.StackTrace)
        End Try
        Return Nothing
    End Function

End Class
''' <summary>
''' Holds one company's live data: a rolling call counter, the calls keyed by that counter, and the
''' last position message per driver terminal. It serializes itself through ISerializable by writing
''' the five named values below; the timer and event subscribers are not written.
''' </summary>
<Serializable()> _
Public Class ClassAndroidUdpCompany
    Implements System.Runtime.Serialization.ISerializable
    Private companyIDValue As String
    ''' <summary>
    ''' Last number handed out by GetNextCallIndex; it is read and changed only under callIndexSync.
    ''' </summary>
    Private _callIndex As UInt16 = 0
    Private callIndexSync As New Object
    Private callIndexHash As Hashtable = Hashtable.Synchronized(New Hashtable)

    '定位
    Private driverClientHash As Hashtable = Hashtable.Synchronized(New Hashtable)


    ''' <summary>
    ''' Rebuilds the company from the names written by GetObjectData. The tables were stored as
    ''' plain copies, so they are wrapped in Hashtable.Synchronized again to restore the wrapper the
    ''' rest of the class relies on.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        'Validate the info parameter.
        If info Is Nothing Then
            Throw New System.ArgumentNullException("info")
        End If

        'Deserialize the information with the GetValue method and 
        'expected type.
        With Me
            .companyId = CStr(info.GetValue("companyId", GetType(System.String)))
            '这是隐藏的字段所以使用_
            ._callIndex = CUShort(info.GetValue("_callIndex", GetType(UInt16)))
            .callIndexSync = DirectCast(info.GetValue("callIndexSync", GetType(Object)), Object)
            .callIndexHash = Hashtable.Synchronized(DirectCast(info.GetValue("callIndexHash", GetType(Hashtable)), Hashtable))
            .driverClientHash = Hashtable.Synchronized(DirectCast(info.GetValue("driverClientHash", GetType(Hashtable)), Hashtable))
        End With

    End Sub

    'Implement this method to serialize data. The method is called 
    'on serialization.
    <Security.Permissions.SecurityPermission( _
        Security.Permissions.SecurityAction.LinkDemand, _
     Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        'Serialize the information. With serialization, information
        'must be added as name-value pairs, where names
        'are Strings and values are the actual values to serialize.
        If info Is Nothing Then
            Throw New System.ArgumentNullException("info")
        End If

        With Me
            ' These names must match the ones read in the deserialization constructor; renaming
            ' one side alone breaks loading of files saved earlier.
            info.AddValue("companyId", .companyId)
            info.AddValue("_callIndex", ._callIndex)
            info.AddValue("callIndexSync", .callIndexSync)
            ' Mono can't serialize a Hashtable.Synchronized wrapper, so plain copies are written.
            info.AddValue("callIndexHash", New Hashtable(.callIndexHash))
            info.AddValue("driverClientHash", New Hashtable(.driverClientHash))
        End With

    End Sub
    Public Property companyId() As String
        Get
            Return companyIDValue
        End Get
        Set(ByVal Value As String)
            companyIDValue = Value
        End Set
    End Property

#Region "发送检查重复线程"
    '发送检查重复线程
    <NonSerialized()> _
    Dim WithEvents checkTimer As New Timers.Timer
    Public Event NeedSendTimeOut(ByVal sender As Object, ByVal cm As ClassAndroidUdpClientCallMsg, ByVal companyID As String)
    '检查超时操作，发布超时事件并从HASH删除
    Private Sub checkTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles checkTimer.Elapsed
        Try
            Dim removeList As New List(Of UInt16)
            Dim needRemoveList As New List(Of UInt16)
            SyncLock Me.callIndexHash.SyncRoot

                ' Only the keys are gathered during this loop, and the table is changed
                ' afterwards, because altering a Hashtable while enumerating it throws.
                For Each cm As ClassAndroidUdpClientCallMsg In Me.callIndexHash.Values
                    ' Age is counted in whole seconds since callDate, so a call is looked at only
                    ' from 81 seconds on.
                    If DateDiff(DateInterval.Second, cm.callDate, Now) > 80 Then
                        ' Example: a call still 未知_失败 at 81 s is set to 超时无应答 and announced; on
                        ' the next tick, 3 s later, it falls into Case Else and is removed. Calls
                        ' in the acknowledged, in-service, en-route, finished or 客户取消 states stay
                        ' in the table however old they get.
                        Select Case cm.isAcked
                            Case EnumTaxiCallAckResult.未知_失败
                                removeList.Add(cm.callID)
                                My.Application.Log.WriteEntry(String.Format("检查超时：{0}", cm.ToString))
                                Exit Select
                            Case EnumTaxiCallAckResult.已应答_成功确认, EnumTaxiCallAckResult.开始服务, EnumTaxiCallAckResult.失败_正在接乘客途中, EnumTaxiCallAckResult.失败_订单已结束
                                Exit Select
                            Case EnumTaxiCallAckResult.客户取消
                                Exit Select
                            Case Else
                                needRemoveList.Add(cm.callID)
                        End Select
                    End If
                Next
            End SyncLock
            '将检查超时的设置
            For Each oneID As UInt16 In removeList
                Dim cm As ClassAndroidUdpClientCallMsg = callIndexHash(oneID)
                If cm IsNot Nothing Then
                    cm.isAcked = EnumTaxiCallAckResult.超时无应答

                    callIndexHash(oneID) = cm
                    ' The event carries the timer as sender and this company's ID, and the manager
                    ' raises it again unchanged.
                    RaiseEvent NeedSendTimeOut(sender, cm, companyId)
                End If
            Next
            '将其他超时的删除
            For Each oneID As UInt16 In needRemoveList
                callIndexHash.Remove(oneID)
            Next

            ' The timer stops once no calls remain, and AddCallHash starts it again.
            If callIndexHash.Count = 0 Then
                checkTimer.Stop()
                My.Application.Log.WriteEntry("checkTimer stop")
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAndroidUdpCompany_ checkTimer_Elapsed" & ex.StackTrace)
        End Try

    End Sub
#End Region


    Sub New()
        Me.companyId = ""
    End Sub

    ''' <summary>
    ''' If the call number is unknown, only a log entry is written.
    ''' </summary>
    Public Sub SetEndDate(ByVal endDate As Date, ByVal callIndex As UInt16)
        Dim ccm As ClassAndroidUdpClientCallMsg = GetCallHash(callIndex)
        If ccm IsNot Nothing Then
            ccm.endTime = endDate
        Else
            My.Application.Log.WriteEntry(String.Format("SetEndDate: ccm is nothing, callIndex:{0}, companyId:{1}", callIndex, companyId))
        End If
    End Sub
    Public Sub SetStartDate(ByVal startDate As Date, ByVal callIndex As UInt16)
        Dim ccm As ClassAndroidUdpClientCallMsg = GetCallHash(callIndex)
        If ccm IsNot Nothing Then
            ccm.startTime = startDate
            ' Marking the call acknowledged keeps the timer from timing it out or removing it.
            ccm.isAcked = EnumTaxiCallAckResult.已应答_成功确认
        End If
    End Sub


    ''' <summary>
    ''' 获得下一个流水号
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNextCallIndex() As UInt16
        SyncLock callIndexSync
            ' The counter wraps before the top of its range. UInt16.MaxValue - 5 is 65530, so once
            ' 65531 has been returned the next call resets the counter to 0 and returns 1. The
            ' value 0 is never returned.
            If _callIndex > UInt16.MaxValue - 5 Then
                _callIndex = 0
            End If
            _callIndex = _callIndex + 1
            Return _callIndex
        End SyncLock
    End Function

    ''' <summary>
    ''' 更新司机位置信息
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <remarks></remarks>
    Public Sub DriversPositionUpdate(ByVal sm As ClassSendMsg)
        ' A message whose terminal ID has five characters or fewer is rejected and only logged.
        If sm IsNot Nothing AndAlso sm.MyTerminalID.Length > 5 Then
            ' Each terminal keeps only its most recent message, and a newer one overwrites the
            ' stored one.
            Dim clientSm As ClassSendMsg = driverClientHash.Item(sm.MyTerminalID)
            If clientSm Is Nothing Then
                driverClientHash.Add(sm.MyTerminalID, sm)
            Else
                driverClientHash.Item(sm.MyTerminalID) = sm
            End If
        Else
            My.Application.Log.WriteEntry("定位信息为空或终端号长度过短")
        End If
    End Sub

    ''' <summary>
    ''' 获得公司司机在线信息列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCompanyPositionList() As List(Of ClassSendMsg)
        Try
            If driverClientHash Is Nothing Then
                Return New List(Of ClassSendMsg)
            End If
            Dim smList As New List(Of ClassSendMsg)
            ' Values are copied under SyncRoot, so the caller gets a snapshot that later updates
            ' do not change.
            SyncLock driverClientHash.SyncRoot
                For Each sm As ClassSendMsg In driverClientHash.Values
                    smList.Add(sm)
                Next
            End SyncLock
            Return smList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAndroidUdpCompany_ GetCompanyPositionList")
        End Try
        ' Reached only after an exception, so the caller gets Nothing rather than an empty list.
        Return Nothing
    End Function

    ''' <summary>
    ''' 获得公司空车列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCompanyLoadOffPositionList() As List(Of ClassSendMsg)
        Try
            If driverClientHash Is Nothing Then
                My.Application.Log.WriteEntry("Me.driverClientHash Is Nothing")
                Return New List(Of ClassSendMsg)
            End If
            Dim smList As New List(Of ClassSendMsg)
            SyncLock driverClientHash.SyncRoot
                For Each sm As ClassSendMsg In driverClientHash.Values
                    ' Only drivers whose IsLoadOn equals EnumLoadOnState.反转 are listed;
                    ' GetSmListByDistance builds on this list.
                    If sm.IsLoadOn = EnumLoadOnState.反转 Then
                        smList.Add(sm)
                    End If
                Next
            End SyncLock
            Return smList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAndroidUdpCompany_ GetCompanyLoadOffPositionList")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 获取范围内的司机在线信息
    ''' </summary>
    ''' <param name="lng"></param>
    ''' <param name="lat"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSmListByDistance(ByVal lng As Double, ByVal lat As Double, ByVal distance As Double) As List(Of ClassSendMsg)
        Dim smList = GetCompanyLoadOffPositionList()
        ' The filter treats rh(0) as the corner with the smallest longitude and largest latitude,
        ' and rh(2) as the corner with the largest longitude and smallest latitude. It keeps
        ' positions inside that box, edges included.
        Dim rh As WindowsControlLibrary.Mapx.MMapPoint() = WindowsControlLibrary.Mapx.ModuleMapx.GetDegreeCoordinates(lng, lat, distance, 4)
        Dim newList = smList.Where(Function(sm As ClassSendMsg) sm.MyRecLongtitude >= rh(0).X And sm.MyRecLatitude <= rh(0).Y And sm.MyRecLongtitude <= rh(2).X And sm.MyRecLatitude >= rh(2).Y).ToList

        If newList IsNot Nothing Then
            Return newList
        End If

        Return New List(Of ClassSendMsg)
    End Function

    ''' <summary>
    ''' 获取call信息
    ''' </summary>
    ''' <param name="callID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallHash(ByVal callID As UInt16) As ClassAndroidUdpClientCallMsg
        ' Returns Nothing when the number is not in the table.
        Return callIndexHash.Item(callID)
    End Function

    ''' <summary>
    ''' 添加、修改call信息
    ''' </summary>
    ''' <param name="callID"></param>
    ''' <param name="tcm"></param>
    ''' <param name="passengerTid"></param>
    ''' <remarks></remarks>
    Public Sub AddCallHash(ByVal callID As UInt16, ByVal tcm As ClassTaxiCallMsg, ByVal passengerTid As String)
        Try
            Dim ccm As ClassAndroidUdpClientCallMsg = callIndexHash.Item(callID)
            ' A new call starts as 未知_失败, the only state the timer turns into 超时无应答. An existing
            ' entry is updated in place, and its isAcked is not set here.
            If ccm Is Nothing Then
                ccm = New ClassAndroidUdpClientCallMsg
                CopyClassValue(tcm, ccm)
                ccm.isAcked = EnumTaxiCallAckResult.未知_失败
                ccm.passengerTid = passengerTid
                ccm.callID = callID
                callIndexHash.Add(callID, ccm)

            Else
                CopyClassValue(tcm, ccm)
                ccm.passengerTid = passengerTid
                ccm.callID = callID
                callIndexHash.Item(callID) = ccm
            End If
            My.Application.Log.WriteEntry("添加到HASH:" + CStr(callID))

            ' Every add resets the interval to 3 s and starts the timer, which restarts checks
            ' that stopped when the table emptied.
            checkTimer.Interval = 3 * 1000
            checkTimer.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassAndroidUdpCompany_ AddCallHash")
        End Try
    End Sub

    ''' <summary>
    ''' 根据司机终端号获得正在服务的最新call信息
    ''' </summary>
    ''' <param name="driverTid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallInfoByDriverTid(ByVal driverTid As String) As ClassAndroidUdpClientCallMsg
        Try

            Dim ccmList As List(Of ClassAndroidUdpClientCallMsg)
            SyncLock Me.callIndexHash.SyncRoot

                ' Among the calls whose ackTid equals this driver terminal, the one with the
                ' latest createDate is returned. The list is built inside the lock so the
                ' enumeration sees no concurrent change.
                ccmList = (From cm As ClassAndroidUdpClientCallMsg In Me.callIndexHash.Values
                    Select cm
                    Where cm.ackTid = driverTid).OrderByDescending(Function(cm) cm.createDate).ToList

                If ccmList IsNot Nothing AndAlso ccmList.Count > 0 Then
                    Return ccmList(0)
                End If
            End SyncLock

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCallInfoByDriverTid")
        End Try
        ' Nothing means either no match or an error.
        Return Nothing
    End Function

    ''' <summary>
    ''' 根据乘客终端号获得正在服务的最新call信息
    ''' </summary>
    ''' <param name="driverTid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallInfoByPassengerTid(ByVal driverTid As String) As ClassAndroidUdpClientCallMsg
        Try

            Dim ccmList As List(Of ClassAndroidUdpClientCallMsg)
            SyncLock Me.callIndexHash.SyncRoot

                ' Same lookup as GetCallInfoByDriverTid, but it matches the argument against
                ' passengerTid.
                ccmList = (From cm As ClassAndroidUdpClientCallMsg In Me.callIndexHash.Values
                    Select cm
                    Where cm.passengerTid = driverTid).OrderByDescending(Function(cm) cm.createDate).ToList

                If ccmList IsNot Nothing AndAlso ccmList.Count > 0 Then
                    Return ccmList(0)
                End If
            End SyncLock

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCallInfoByPassengerTid")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
