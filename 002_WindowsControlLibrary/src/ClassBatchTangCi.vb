' Turns one vehicle's time-stamped ClassSendMsg samples (weight, speed, oil, position, load state)
' into ClassTransLog trip records, each carrying ClassTransLogDetails. Three batch entry points do
' this: BatchZoneAlertNoAlertSet, BatchZoneAlertWithLoadOnSingle and BatchZoneAlertWithLoadOn.
' Each one sorts the samples by MyRecDate and groups them with GetAvgListInArrayWeight. It widens
' each group's first and last sample with the FindSmStopBef/FindSmStopAf overloads, fills in
' addresses through GetAddr, and then drops records by weight, distance and duration. Separately,
' the ptInZoneAlert and OutRecAlert handlers keep per-terminal zone entry and exit samples in
' zoneStateHashTid under a lock. The exit handler compares weights before entry with weights after
' exit and appends a record to the shared transLogList, which the batch functions return from
' their outermost Catch.
Imports WindowsControlLibrary.Mapx
Public Class ClassBatchTangCi
    Private isWriteLog As Boolean '是否记录日志，用于debug
    Private lastZoneStateManager As New ClassZoneAlertStateManager()       '报警区域状态
    Private planetdataManager As New ClassPlanetDataManager()
    ''' <summary>
    ''' Handled inside this class by ClassBatchTangCi_ptInZoneAlert, which stores the sample as the
    ''' zone's entry sample for the sending terminal.
    ''' </summary>
    Event ptInZoneAlert(ByVal o As Object, ByVal vi As ClassVehicleInfo, ByVal p As Mapx.MMLine, ByVal sm As ClassSendMsg) '判断出状态发生了改变
    ''' <summary>
    ''' Handled by ClassBatchTangCi_ptInZone, whose body is empty, so raising this event changes no
    ''' state here.
    ''' </summary>
    Event ptInZone(ByVal o As Object, ByVal vi As ClassVehicleInfo, ByVal p As Mapx.MMLine, ByVal sm As ClassSendMsg) '判断出状态发生了改变

    <Serializable()> _
    Private Class ClassZoneStateHash
        Private zoneStateHash As Hashtable
        Public Sub New()
            ' Hashtable.Synchronized serializes single calls only; Add below does a lookup and
            ' then a write, so the handlers in this class call it inside SyncLock
            ' zoneStateHashTid.
            zoneStateHash = Hashtable.Synchronized(New Hashtable)
        End Sub
        Public Function GetByZoneName(ByVal zoneName As String) As ClassZoneState
            ' The Hashtable indexer returns Nothing for a name never added, so callers get Nothing
            ' rather than an exception for an unknown zone.
            Return zoneStateHash(zoneName)
        End Function
        ''' <summary>
        ''' 清空zoneHash内容,记得要在其不为null的情况下使用,否则zoneHash就为nothing了
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ClearZoneHash()
            ' Clear empties the same wrapped table, so the next Add numbers its first zone 0
            ' again.
            zoneStateHash.Clear()
        End Sub
        ''' <summary>
        ''' 按照index从小到大排序的一个List
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetZoneList() As List(Of ClassZoneState)
            Dim zsList As New List(Of ClassZoneState)
            For Each cz As ClassZoneState In zoneStateHash.Values
                zsList.Add(cz)
            Next
            ' index is the table size at first insertion, so this sort gives first-seen order.
            ' Example: zones A, B, then A again give A(0), B(1), because re-adding A keeps its
            ' original index.
            zsList.Sort(Function(a As ClassZoneState, b As ClassZoneState) a.index.CompareTo(b.index))
            Return zsList
        End Function
        Public Sub Add(ByVal zoneName As String, ByVal sm As ClassSendMsg, ByVal zoneState As EnumZoneState)
            ' Nothing here means the zone is new for this terminal; otherwise the existing entry
            ' is updated in place so its index and the other direction's sample survive.
            Dim cz As ClassZoneState = zoneStateHash(zoneName)
            If cz Is Nothing Then
                cz = New ClassZoneState
                With cz
                    .zoneName = zoneName
                    ' Only the two enum values shown store the sample; any other EnumZoneState
                    ' leaves both sample properties at their defaults.
                    If zoneState = EnumZoneState.出区域 Then .outSendMsg = sm
                    If zoneState = EnumZoneState.入区域 Then
                        .inSendmsg = sm
                    End If

                    ' Taken before the Add, so indexes run 0, 1, 2 in order of first appearance.
                    .index = zoneStateHash.Count
                End With
                zoneStateHash.Add(zoneName, cz)
            Else
                With cz
                    .zoneName = zoneName
                    If zoneState = EnumZoneState.出区域 Then .outSendMsg = sm
                    If zoneState = EnumZoneState.入区域 Then
                        .inSendmsg = sm
                    End If

                End With
                ' cz is the object already stored under this key, so the With block has already
                ' changed it; this assignment writes the same reference back.
                zoneStateHash(zoneName) = cz
            End If
        End Sub
        ''' <summary>
        ''' Stores the given object as is, replacing any earlier entry under that name, so its index
        ''' comes from the caller rather than from the table size.
        ''' </summary>
        Public Sub Add(ByVal zoneName As String, ByVal zoneState As ClassZoneState)
            Dim cz As ClassZoneState = zoneStateHash(zoneName)
            If cz Is Nothing Then
                zoneStateHash.Add(zoneName, zoneState)
            Else
                zoneStateHash(zoneName) = zoneState
            End If
        End Sub
    End Class

    <Serializable()> _
    Private Class ClassZoneState
        Public Property inSendmsg As New ClassSendMsg
        Public Property index As Integer
        Public Property outSendMsg As New ClassSendMsg
        Public Property zoneName As String
    End Class
    ''' <summary>
    ''' Handled inside this class by ClassBatchTangCi_OutRecAlert, which treats currentSm as the
    ''' exit sample for zone and may append a record to transLogList.
    ''' </summary>
    Event OutRecAlert(ByVal o As Object, ByVal mml As MMLine, ByVal sm As ClassSendMsg, ByVal vi As ClassVehicleInfo, ByVal smList As List(Of ClassSendMsg))
    ''区域缓存
    Private _dbZones As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''数据库连接地址
    Private _dbStr As String = ""
    Private transLogManager As New ClassTransLogManager
    Private transLogDetailsManager As New ClassTransLogDetailsManager
    ''' <summary>
    ''' The address database string and manager are passed unchanged to GetAddr by all three batch
    ''' functions.
    ''' </summary>
    Private _addrDbStr As String
    Private _addrManager As ClassAddrManager
    ''最终可以生成的列表
    Private transLogList As New List(Of ClassTransLog)
    ''' <summary>
    ''' Maps MyTerminalID to that terminal's ClassZoneStateHash and also serves as the lock object
    ''' for both zone handlers.
    ''' </summary>
    Private zoneStateHashTid As Hashtable = Hashtable.Synchronized(New Hashtable)

    ''' <summary>
    ''' Only stores the address collaborators used by GetAddr; the other fields are set by their
    ''' initializers.
    ''' </summary>
    Public Sub New(ByVal addrDbStr As String, ByVal addrManager As ClassAddrManager)
        _addrDbStr = addrDbStr
        _addrManager = addrManager

    End Sub
    ''' <summary>
    ''' 找原始信号前一个离散点
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <param name="smList"></param>
    ''' <param name="avg"></param>
    ''' <param name="rate"></param>
    ''' <param name="lastEndDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindSmStopBef(ByVal sm As ClassSendMsg, ByVal smList As List(Of ClassSendMsg), ByVal avg As Decimal, ByVal rate As Decimal, ByVal lastEndDate As Date) As ClassSendMsg

        Try
            ' Index order is treated as time order, so smList must already be sorted by MyRecDate;
            ' the caller sorts it before calling.
            Dim findSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate <= sm.MyRecDate).ToList

            ' A DateTime set to Nothing equals DateTime.MinValue; the caller passes that when no
            ' detail exists yet, so the lower bound applies only from the second group onward.
            If lastEndDate <> Nothing Then
                findSmList = findSmList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate >= lastEndDate).ToList
                ' No sample lies between the previous detail's end and sm, so the scan is skipped
                ' and the newest sample at or before sm is returned unchanged.
                If findSmList.Count = 0 Then
                    findSmList = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate <= sm.MyRecDate).ToList
                    If findSmList.Count > 0 Then
                        Return findSmList(findSmList.Count - 1)
                    End If
                End If
            End If
            For i As Integer = findSmList.Count - 1 To 0 Step -1
                ' Both conditions are evaluated because And does not short-circuit; a sample has
                ' to be nearly stopped and well under the group average to count as the stop
                ' before loading.
                If findSmList(i).MyRecSpeed < 10 And findSmList(i).weight / avg < rate Then
                    ' The match is the newest candidate (often sm itself), so there is no later
                    ' sample to return and the match itself is used.
                    If i + 1 >= findSmList.Count Then
                        Return findSmList(i)
                    Else
                        Return findSmList(i + 1)
                    End If
                End If
            Next
            ' No slow, light sample was found, so the begin point stays at the newest candidate
            ' and the group is not widened.
            If findSmList.Count > 0 Then
                Return findSmList(findSmList.Count - 1)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSmBef")
        End Try
        ' Reached when there are no candidates or after a logged exception; callers treat Nothing
        ' as "skip this group".
        Return Nothing
    End Function

    ''' <summary>
    ''' Forward mirror of the five-argument FindSmStopBef. Candidates are the samples at or after
    ''' sm, limited to avgTime*1.5 seconds after sm when avgTime is positive. It returns the sample
    ''' just before the first slow (speed under 10), light (weight/avg under rate) sample. Example:
    ''' avgTime 600 limits the window to 900 seconds after sm.
    ''' </summary>
    Public Function FindSmStopAf(ByVal sm As ClassSendMsg, ByVal smList As List(Of ClassSendMsg), ByVal avg As Decimal, ByVal rate As Decimal, ByVal avgTime As Integer) As ClassSendMsg
        Try
            Dim findSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate >= sm.MyRecDate).ToList

            If avgTime > 0 Then
                ' avgTime is the average duration in seconds of the details built so far, so the
                ' end is searched no further than one and a half typical trips past sm.
                findSmList = findSmList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate <= DateAdd(DateInterval.Second, (avgTime * 1.5), sm.MyRecDate)).ToList
                ' Nothing falls inside the window, so the first sample at or after sm is returned
                ' without scanning.
                If findSmList.Count = 0 Then
                    findSmList = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate >= sm.MyRecDate).ToList
                    If findSmList.Count > 0 Then
                        Return findSmList(0)
                    End If

                End If
            End If


            For i As Integer = 0 To findSmList.Count - 1 Step +1
                If findSmList(i).MyRecSpeed < 10 And findSmList(i).weight / avg < rate Then
                    ' Returns the last loaded sample before the stop; when the very first
                    ' candidate already qualifies, that candidate is returned.
                    If i > 0 Then
                        Return findSmList(i - 1)
                    Else
                        Return findSmList(0)
                    End If
                End If
            Next
            ' No stop found, so the end stays at the first candidate, normally sm itself.
            If findSmList.Count > 0 Then
                Return findSmList(0)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSmAf")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 找到离散点前一个启动的点
    ''' </summary>
    ''' <param name="befList"></param>
    ''' <param name="filterCount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindSmStopBef(ByVal befList As List(Of ClassSendMsg), ByVal filterCount As Integer) As ClassSendMsg
        For i As Integer = befList.Count - 1 To filterCount Step -1
            Dim allSp As Boolean = True
            Dim j As Integer
            For j = 0 To filterCount - 1
                If befList(i - j).MyRecSpeed <> 0 Then
                    allSp = False
                End If
            Next
            ' After the inner For, j equals filterCount, so befList(i - j) is the sample before
            ' the zero-speed run; the outer bound i >= filterCount keeps that index at 0 or above.
            If allSp Then Return befList(i - j)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds a trip's begin sample using the group's maximum weight. It first prefers the newest
    ''' sample at least addMinute minutes before sm whose weight is under 40% of tcWeight. Otherwise
    ''' it looks among the samples up to that cutoff for zero-speed runs of 4, 3, 2, 1 and 0
    ''' samples. The last fallbacks are the first candidate and then the first sample of smList.
    ''' Example: tcWeight 30000 sets the light threshold at 12000.
    ''' </summary>
    Public Function FindSmStopBef(ByVal sm As ClassSendMsg, ByVal smList As List(Of ClassSendMsg), ByVal addMinute As Integer, ByVal tcWeight As Decimal) As ClassSendMsg
        Try
            Dim stopAvg As Decimal = tcWeight
            ' The cutoff is sm minus addMinute minutes; with addMinute 0 it is sm itself, so sm
            ' can qualify when it is light.
            Dim findSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate <= DateAdd(DateInterval.Minute, 0 - addMinute, sm.MyRecDate) And csm.weight < stopAvg * 0.4).ToList
            If findSmList.Count = 0 Then
                findSmList = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate <= DateAdd(DateInterval.Minute, 0 - addMinute, sm.MyRecDate)).ToList
            Else
                ' The newest light sample before the cutoff is taken as the moment just before
                ' loading.
                Return findSmList(findSmList.Count - 1) ''已经找到符合条件的数据
            End If
            ' Longer zero-speed runs are tried first. Run length 0 always returns the last
            ' candidate when there is one, so the two fallbacks below are reached only when no
            ' sample lies before the cutoff.
            For avgtime As Integer = 4 To 0 Step -1 ''从4*0.5=2分钟依次取到0
                Dim oneTimeSm As ClassSendMsg = FindSmStopBef(findSmList, avgtime)
                If oneTimeSm IsNot Nothing Then Return oneTimeSm
            Next
            If findSmList.Count > 0 Then Return findSmList(0)
            ' With no sample before the cutoff, the earliest sample of the whole list becomes the
            ' begin point; an empty smList ends in Nothing.
            If smList.Count > 0 Then Return smList(0)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSmStopBef")
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Finds a trip's end sample; this is the forward mirror of the four-argument FindSmStopBef. It
    ''' takes the earliest sample at least addMinute minutes after sm whose weight is under 40% of
    ''' tcMaxWeight. Otherwise it takes the first zero-speed run of 4 down to 0 samples after the
    ''' cutoff. The fallbacks are the last candidate, then the last sample of smList, and finally sm
    ''' itself.
    ''' </summary>
    Public Function FindSmStopAf(ByVal sm As ClassSendMsg, ByVal smList As List(Of ClassSendMsg), ByVal addMinute As Integer, ByVal tcMaxWeight As Decimal) As ClassSendMsg
        Try
            Dim stopAvg As Decimal = tcMaxWeight
            '优先从停车的判断结果开始寻找，如果找到，那么停就是这个点
            Dim findSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate >= DateAdd(DateInterval.Minute, addMinute, sm.MyRecDate) And csm.weight < stopAvg * 0.4).ToList
            If findSmList.Count > 0 Then
                Return findSmList(0)
            End If
            findSmList = smList.Select(Of ClassSendMsg)(Function(csm) csm).Where(Function(csm) csm.MyRecDate >= DateAdd(DateInterval.Minute, addMinute, sm.MyRecDate)).ToList
            ' Run length 0 returns the first candidate whenever there is one, so the fallbacks
            ' below apply only when no sample lies at or after the cutoff.
            For avgtime As Integer = 4 To 0 Step -1 ''从4*0.5=2分钟依次取到0
                Dim oneTimeSm As ClassSendMsg = FindSmStopAf(findSmList, avgtime)
                If oneTimeSm IsNot Nothing Then
                    Return oneTimeSm
                End If
            Next
            If findSmList.Count > 0 Then
                Return findSmList(findSmList.Count - 1)
            End If
            If smList.Count > 0 Then
                Return smList(smList.Count - 1)
            End If
            ' Unlike the begin search, an empty smList yields sm rather than Nothing, so only an
            ' exception makes this overload return Nothing.
            Return sm
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSmStopAf")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Scans forward for filterCount consecutive samples whose speed is exactly 0, starting at i,
    ''' and returns befList(i + filterCount), the first sample after the run. The bound Count -
    ''' filterCount - 1 keeps that index inside the list. Example: 10 samples, filterCount 3. i runs
    ''' 0 to 6 and checks i to i+2; a match at i=6 returns index 9.
    ''' </summary>
    Public Function FindSmStopAf(ByVal befList As List(Of ClassSendMsg), ByVal filterCount As Integer) As ClassSendMsg
        For i As Integer = 0 To befList.Count - filterCount - 1 Step +1
            Dim allSp As Boolean = True
            Dim j As Integer
            For j = 0 To filterCount - 1
                If befList(i + j).MyRecSpeed <> 0 Then
                    allSp = False
                End If
            Next
            If allSp Then Return befList(i + j)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 将一个list转化为根据时间分段的lsit
    ''' </summary>
    ''' <param name="eiList"></param>
    ''' <param name="hasValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BatchCombinByTime(ByVal eiList As List(Of ClassTransLogDetails), ByRef hasValue As Boolean, Optional ByVal combineTime As Integer = 5) As List(Of ClassTransLogDetails)
        If eiList Is Nothing Then Return Nothing
        ' Empty or Nothing input returns Nothing before hasValue is touched, so the caller's flag
        ' keeps whatever it held.
        If eiList.Count = 0 Then Return Nothing
        hasValue = False
        Dim newEiList As New List(Of ClassTransLogDetails)
        Try
            Dim curTransDetails As ClassTransLogDetails = eiList(0)
            Dim curIndex As ClassTransLogDetails
            Dim startThis As Integer = -1
            For i As Integer = 0 To eiList.Count - 2 Step +1

                curIndex = eiList(i + 1)
                ' curTransDetails moves only in the Else branch, so every later detail of a run is
                ' compared with the detail that opened the run, not with its direct neighbour.
                If curIndex.inDate <= curTransDetails.outDate Then
                    If startThis = -1 Then
                        startThis = i
                    End If
                    hasValue = True

                Else
                    '现在到新的一段了
                    If startThis <> -1 Then
                        Dim td As New ClassTransLogDetails
                        With td
                            .inDate = eiList(startThis).inDate
                            .outDate = eiList(i).outDate
                            .createDate = Now
                            .inOil = eiList(startThis).inOil
                            .outOil = eiList(i).outOil
                            '计算重量最大值
                            Dim rangeLdList(i - startThis) As ClassTransLogDetails
                            Array.Copy(eiList.ToArray, startThis, rangeLdList, 0, i - startThis + 1)
                            .inWeight = rangeLdList.Select(Of Decimal)(Function(ld As ClassTransLogDetails) ld.inWeight).Max
                            ' outWeight is taken from the last detail's inWeight, not from its
                            ' outWeight.
                            .outWeight = eiList(i).inWeight
                            .runIndex = 0
                            .transLogIndex = 0
                            .sn = 0
                            .zoneName = ""
                        End With
                        newEiList.Add(td)
                        startThis = -1
                    Else
                        newEiList.Add(curTransDetails)
                    End If
                    curTransDetails = curIndex
                End If
                If i = eiList.Count - 1 Then '正好就在最后一个点的时候它还没有加入到运单中，这时候加入
                    newEiList.Add(curTransDetails)
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchCombinByTime")
        End Try

        Return newEiList
    End Function
    ''' <summary>
    ''' 获取startIndex+1的卸载索引
    ''' </summary>
    ''' <param name="resultSmList"></param>
    ''' <param name="startIndex"></param>
    ''' <param name="fstTransDetails"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNextSub(ByVal resultSmList As List(Of ClassTransLogDetails), ByVal startIndex As Integer, ByVal fstTransDetails As ClassTransLogDetails) As Integer
        Dim i As Integer
        For i = startIndex + 1 To resultSmList.Count - 1 Step +1
            Dim nextTd As ClassTransLogDetails = resultSmList(i)
            If fstTransDetails.inWeight < nextTd.inWeight Then
                Return i - 1
            Else
                fstTransDetails = resultSmList(i)
            End If
        Next
        Return i
    End Function
    ''' <summary>
    ''' Mirror of GetNextSub: follows a non-decreasing inWeight run and returns the index before the
    ''' first drop, or Count when no drop occurs.
    ''' </summary>
    Public Function GetNextAdd(ByVal resultSmList As List(Of ClassTransLogDetails), ByVal startIndex As Integer, ByVal fstTransDetails As ClassTransLogDetails) As Integer
        Dim i As Integer
        For i = startIndex + 1 To resultSmList.Count - 1 Step +1
            Dim nextTd As ClassTransLogDetails = resultSmList(i)
            If fstTransDetails.inWeight > nextTd.inWeight Then
                Return i - 1
            Else
                fstTransDetails = resultSmList(i)
            End If
        Next
        Return i
    End Function

    ''' <summary>
    ''' 批处理区域报警
    ''' </summary>
    ''' <param name="vi"></param>
    ''' <param name="smList"></param>
    ''' <param name="zoneList"></param>
    ''' <remarks></remarks>
    Public Function BatchZoneAlertNoAlertSet(ByVal vi As ClassVehicleInfo, ByRef smList As List(Of ClassSendMsg), ByVal zoneList As List(Of MMLine)) As List(Of ClassTransLog)
        Dim bReturnTranLog As New List(Of ClassTransLog)
        Try
            Dim isWriteLog As Boolean = True
            Try
                Dim avgSpeedForAllTang As Decimal = 0
                For Each sm As ClassSendMsg In smList
                    ' Rounds each weight to two decimals by formatting it and converting the
                    ' string back; the caller's sample objects are changed.
                    sm.weight = sm.weight.ToString("f2")
                Next
                ' Passed as the rate argument: a sample counts as light when its weight is under
                ' half the group's average weight.
                Dim minTangCiWeight As Decimal = 0.5 ''超过多少算作一趟
                ''对信号进行预处理，删除不符合条件的信号
                Dim eiList As New List(Of ClassTransLogDetails)
                If smList.Count > 0 Then
                    Try
                        ' Sorting makes index order match time order, which every FindSmStop
                        ' overload depends on; a failing comparison is ignored.
                        smList.Sort(Function(a As ClassSendMsg, b As ClassSendMsg) a.MyRecDate.CompareTo(b.MyRecDate))
                    Catch ex As Exception
                    End Try

                End If
                ' Only samples faster than 5 are grouped, so the weight groups describe driving
                ' rather than standing time.
                Dim tempList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(sm) sm).Where(Function(sm) sm.MyRecSpeed > 5).ToList
                Dim avgList As List(Of ClassSendMsg()) = GetAvgListInArrayWeight(tempList.ToArray, 3, 0.1)
                ' Each group's mean weight is added here and divided by the group count below,
                ' giving the mean of group means rather than the mean of all samples.
                Dim avgOfList As Decimal = 0 '每一分钟的重量，不论有几个，先进行不同点及分钟内的取平均
                For Each oneMinList As ClassSendMsg() In avgList
                    Dim oneMinAv As Decimal = oneMinList.Select(Of Double)(Function(avgsm As ClassSendMsg) avgsm.weight).Average
                    avgOfList += oneMinAv
                Next
                If avgList.Count > 0 Then
                    avgOfList = avgOfList / avgList.Count '求出所有不为-1的分钟数据重量的平均重量
                Else
                    avgOfList = 0
                End If

                Dim findAvgList As New List(Of ClassSendMsg())

                For Each oneMinList As ClassSendMsg() In avgList
                    Dim oneMinAv As Decimal = oneMinList.Select(Of Double)(Function(avgsm As ClassSendMsg) avgsm.weight).Average
                    ' Example: group means 20000, 30000 and 10000 give a mean of 20000 and a
                    ' threshold of 16000, so the first two groups are kept and the third is
                    ' dropped.
                    If oneMinAv >= avgOfList * 0.8 Then
                        findAvgList.Add(oneMinList)
                    End If
                Next
                avgList = findAvgList
                If avgList Is Nothing = False Then
                    For Each oneMinList As ClassSendMsg() In avgList
                        Dim beginSm As ClassSendMsg = oneMinList.First
                        Dim endSm As ClassSendMsg = oneMinList.Last
                        ' Int rounds down, so the detail's inWeight is a whole number below or
                        ' equal to the group mean.
                        Dim avgWeight As Decimal = Int(oneMinList.Average(Function(sm As ClassSendMsg) sm.weight))

                        ' Groups are handled in avgList order, so this is the end of the last
                        ' detail added, and the begin search is not allowed to reach back before
                        ' it.
                        Dim lastEndDate As DateTime = Nothing
                        If eiList.Count > 0 Then
                            lastEndDate = eiList(eiList.Count - 1).outDate
                        End If
                        beginSm = FindSmStopBef(beginSm, smList, avgWeight, minTangCiWeight, lastEndDate)
                        Dim lastCostTime As Integer = 0
                        If eiList.Count > 0 Then
                            ' Average duration in seconds of the details so far. Example: details
                            ' of 400 and 800 seconds give 600, so the end search looks at most 900
                            ' seconds past the group's last sample.
                            lastCostTime = eiList.Average(Function(ld As ClassTransLogDetails) DateDiff(DateInterval.Second, ld.inDate, ld.outDate))
                        End If
                        endSm = FindSmStopAf(endSm, smList, avgWeight, minTangCiWeight, lastCostTime)
                        ' When either search returns Nothing, the empty branch drops the group
                        ' without creating a detail.
                        If beginSm Is Nothing OrElse endSm Is Nothing Then
                        Else
                            Dim newEi As New ClassTransLogDetails
                            With newEi
                                .inDate = beginSm.MyRecDate
                                .outDate = endSm.MyRecDate
                                .createDate = Now
                                .inOil = beginSm.Oil
                                .outOil = endSm.Oil
                                .inWeight = avgWeight
                                .outWeight = endSm.weight
                                .runIndex = 0
                                .transLogIndex = 0
                                .sn = 0
                                .zoneName = ""
                                .lng = beginSm.MyRecLongtitude
                                .lat = beginSm.MyRecLatitude
                                .endLng = endSm.MyRecLongtitude
                                .endLat = endSm.MyRecLatitude
                            End With
                            eiList.Add(newEi)
                        End If
                    Next
                End If


                '对eilist按照时间排序
                Try
                    ' Sorting by inDate before GetAddr makes the sn numbers below follow time
                    ' order.
                    eiList.Sort(Function(a As ClassTransLogDetails, b As ClassTransLogDetails) a.inDate.CompareTo(b.inDate))
                Catch ex As Exception
                End Try

                If eiList IsNot Nothing AndAlso eiList.Count > 0 Then
                    ' The list returned by GetAddr replaces eiList; its zoneName and endZoneName
                    ' become the load and unload sites.
                    eiList = GetAddr(eiList, _addrManager, _addrDbStr, zoneList)

                    For Each ld As ClassTransLogDetails In eiList
                        Dim tl As New ClassTransLog
                        With tl
                            .createDate = Now
                            .distance = 0
                            .loadDate = ld.inDate
                            .loadSite = ld.zoneName
                            ' Each ClassTransLog gets exactly one detail, so ldFst and ldEnd below
                            ' are the same object.
                            .logDetails.Add(ld)

                            ''从eilist中排序得到第一个loaddate和最后一个挂接到remarkload和remarkunload
                            Dim ldFst As ClassTransLogDetails = .logDetails(0)
                            Dim ldEnd As ClassTransLogDetails = .logDetails(.logDetails.Count - 1)

                            .materialDensity = 0
                            .materialName = ""

                            ' sn counts only records already accepted, so skipped details take no
                            ' number; the later filters can still leave gaps.
                            .sn = bReturnTranLog.Count


                            .totalPrice = 0
                            .totalSize = 0
                            ' DateDiff subtracts its second argument from its third, so this is
                            ' inDate minus outDate in whole minutes.
                            .totalTime = DateDiff(DateInterval.Minute, ldEnd.outDate, ldFst.inDate)
                            .unloadDate = ldEnd.outDate
                            .unLoadSite = ldEnd.endZoneName
                            .vehicleNo = vi.VehicleNO
                            ' The largest inWeight divided by 1000, then rounded to two decimals
                            ' through a string on the next line.
                            .weight = (.logDetails.Max(Function(ldt As ClassTransLogDetails) ldt.inWeight)) / 1000
                            .weight = .weight.ToString("f2")

                            ' The samples inside the detail's own time span, used for distance and
                            ' for the flatness test.
                            Dim tempSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(tmpsm As ClassSendMsg) tmpsm).Where(Function(tmpsm As ClassSendMsg) tmpsm.MyRecDate >= ld.inDate And tmpsm.MyRecDate <= ld.outDate).ToList
                            .distance = WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(tempSmList).ToString("f2")
                            ' maxSpeed, minSpeed and avgSpeed hold weight statistics of the span.
                            ' An empty span makes Max throw, which jumps to the Catch at the end
                            ' of the method and returns the records gathered so far without the
                            ' later filters.
                            Dim maxSpeed As Decimal = tempSmList.Select(Of Double)(Function(tmpsm As ClassSendMsg) tmpsm.weight).Max
                            Dim minSpeed As Decimal = tempSmList.Select(Of Double)(Function(tmpsm As ClassSendMsg) tmpsm.weight).Min
                            Dim avgSpeed As Decimal = tempSmList.Select(Of Double)(Function(tmpsm As ClassSendMsg) tmpsm.weight).Average
                            ' All three must be non-zero before dividing by avgSpeed; And
                            ' evaluates every operand.
                            If Not maxSpeed = 0 And Not minSpeed = 0 And Not avgSpeed = 0 Then
                                ' Weight that stays within 5% of its average in both directions is
                                ' treated as no load change. Example: average 20000, max 20800
                                ' (4%) and min 19500 (2.5%) cause the record to be skipped.
                                If (maxSpeed - avgSpeed) / avgSpeed < 0.05 And (avgSpeed - minSpeed) / avgSpeed < 0.05 Then
                                    Continue For
                                End If
                            End If
                        End With
                        bReturnTranLog.Add(tl)


                    Next
                End If
                ''按重量，把小于最大值的20%的数据删掉
                avgSpeedForAllTang = 0
                If bReturnTranLog.Count > 0 Then
                    ' Holds the largest record weight, despite the variable's name.
                    avgSpeedForAllTang = bReturnTranLog.Select(Of Decimal)(Function(transLog As ClassTransLog) transLog.weight).Max
                End If
                ' Example: a largest weight of 30 keeps only records heavier than 6; records with
                ' zero distance are dropped whatever their weight.
                bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(transLog As ClassTransLog) transLog).Where(Function(transLog As ClassTransLog) transLog.weight > avgSpeedForAllTang * 0.2 AndAlso transLog.distance > 0).ToList

                For Each tranlog As ClassTransLog In bReturnTranLog
                    Dim array() As String = New String() {" "}
                    Dim tmpstr() As String
                    ' Empty tokens are removed, and a site made of two or more space-separated
                    ' parts is reduced to its second part. Example: "A B C" becomes "B", while a
                    ' single word is unchanged.
                    tmpstr = tranlog.loadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.loadSite = tmpstr(1)
                    End If
                    tmpstr = tranlog.unLoadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.unLoadSite = tmpstr(1)
                    End If
                Next
                '处理离开时间相同的数据
                BatchSameUloadDate(bReturnTranLog)
                ' Drops every record whose load-unload interval lies inside another record's
                ' interval.
                bReturnTranLog = BatchTimeContains(bReturnTranLog)
                ' Records whose load and unload times are less than 30 seconds apart, in either
                ' order, are removed.
                bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(translog As ClassTransLog) translog).Where(Function(translog As ClassTransLog) Math.Abs(DateDiff(DateInterval.Second, translog.unloadDate, translog.loadDate)) >= 30).ToList
                Return bReturnTranLog
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet1234" & ex.StackTrace)
            End Try
            Return bReturnTranLog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet111111: " & ex.StackTrace)
            ' An outer failure returns the shared transLogList built by the OutRecAlert handler,
            ' not this call's partial list.
            Return transLogList
        End Try
    End Function
    ''' <summary>
    ''' 将运单整理到《运单表》中
    ''' </summary>
    ''' <param name="tlList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BatchTimeContains(ByVal tlList As List(Of ClassTransLog)) As List(Of ClassTransLog)
        Dim newTlList As New List(Of ClassTransLog)
        For i As Integer = 0 To tlList.Count - 1 Step +1
            Dim curIndex As Integer = BatchTimeContains(i, tlList)           '当前的运单
            If curIndex = -1 Then '没有合适的可以替代的运单,就将自己放入到newTlList里面来
                newTlList.Add(tlList(i))
            End If
        Next
        Return newTlList
    End Function
    ''' <summary>
    ''' 将运单插入到《运单表》中，并且处理好包含关系。返回-1表示没有可以被替代的
    ''' </summary>
    ''' <param name="cIndex"></param>
    ''' <param name="tlList"></param>
    ''' <returns>返回可以替代的运单index</returns>
    ''' <remarks>算法始终认为index小的可以包含其后面的所有运单,或者第一个能包含它的运单</remarks>
    Public Function BatchTimeContains(ByVal cIndex As Integer, ByVal tlList As List(Of ClassTransLog)) As Integer
        Try
            Dim curTl As ClassTransLog = tlList(cIndex)           '当前的运单
            For i As Integer = 0 To tlList.Count - 1 Step +1
                If Not i = cIndex Then
                    Dim index As ClassTransLog = tlList(i)
                    If index.loadDate <= curTl.loadDate And index.unloadDate >= curTl.unloadDate Then
                        Return i
                    End If
                End If
            Next
        Catch ex As Exception

        End Try


        Return -1
    End Function
    ''' <summary>
    ''' 将卸载时间相等的数据进行合并【前合后不合】
    ''' </summary>
    ''' <param name="transLogList"></param>
    Public Sub BatchSameUloadDate(ByVal transLogList As List(Of ClassTransLog))
        Try
            For i As Integer = 0 To transLogList.Count - 1 Step +1
                Dim curLog As ClassTransLog = transLogList(i)
                Dim index As Integer = GetSameUnloadDate(transLogList, i)
                If Not index = -1 Then
                    Dim sdLog As ClassTransLog = transLogList(index)
                    If sdLog.loadDate > curLog.loadDate Then
                        curLog.unloadDate = sdLog.loadDate
                    End If
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSameUloadDate")
        End Try
    End Sub
    ''' <summary>
    ''' 获取和当前离开时间相同的下一个日期
    ''' </summary>
    ''' <param name="transLogList"></param>
    ''' <param name="curIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSameUnloadDate(ByVal transLogList As List(Of ClassTransLog), ByVal curIndex As Integer) As Integer
        ' Returns the first index other than curIndex, scanning from 0, whose unloadDate equals
        ' the current record's; -1 when there is none or after a logged exception.
        Try
            Dim curLog As ClassTransLog = transLogList(curIndex)
            For i As Integer = 0 To transLogList.Count - 1 Step +1
                If Not i = curIndex Then
                    If curLog.unloadDate = transLogList(i).unloadDate Then
                        Return i
                    End If
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetSameUnloadDate")
        End Try

        Return -1
    End Function
    ''' <summary>
    ''' 获取从启动索引开始第一个状态改变的位置，如果返回-1表示没有发生改变
    ''' </summary>
    ''' <param name="smList"></param>
    ''' <param name="startIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLoadOnChange(ByVal smList As List(Of ClassSendMsg), ByVal startIndex As Integer) As Integer
        ' startIndex must be a valid index, because its state is read before the loop.
        Dim state As EnumLoadOnState = smList(startIndex).IsLoadOn
        For i As Integer = startIndex + 1 To smList.Count - 1 Step +1
            If Not smList(i).IsLoadOn = state Then
                Return i
            End If
        Next
        ' -1 means the state at startIndex lasts to the end of the list.
        Return -1
    End Function
    ''' <summary>
    ''' Seconds from startIndex to the next load-state change. A state that lasts to the end of the
    ''' list returns 0, so a trailing run never looks long to callers.
    ''' </summary>
    Public Function GetLoadOnContinueTime(ByVal smList As List(Of ClassSendMsg), ByVal startIndex As Integer) As Integer
        Dim indexchange As Integer = GetLoadOnChange(smList, startIndex)
        If Not indexchange = -1 Then
            Return DateDiff(DateInterval.Second, smList(startIndex).MyRecDate, smList(indexchange).MyRecDate)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns at most one group, the one with the highest mean weight; with equal means the
    ''' earlier group wins. maudcOfList starts at 0, so groups whose mean is not positive are never
    ''' picked, and the result is then empty with a "no max" log entry. Example: means 12, 30 and 25
    ''' return the second group.
    ''' </summary>
    Public Function BatchAvgSmList(ByVal avgSmList As List(Of ClassSendMsg())) As List(Of ClassSendMsg())
        Dim retList As New List(Of ClassSendMsg())

        If avgSmList IsNot Nothing AndAlso avgSmList.Count > 0 Then
            Dim maudc As Decimal = 0
            Dim maudcIndex As Integer = -1
            Dim maudcOfList As Decimal = 0
            Dim iIndex As Integer = 0
            For Each oneMinList As ClassSendMsg() In avgSmList
                Dim oneMinAv As Decimal = oneMinList.Select(Of Double)(Function(avgsm As ClassSendMsg) avgsm.weight).Average
                If oneMinAv > maudcOfList Then
                    maudcOfList = oneMinAv
                    maudcIndex = iIndex
                End If
                maudc += oneMinAv
                iIndex += 1
            Next
            If maudcIndex >= 0 Then

                retList.Add(avgSmList(maudcIndex))
            Else
                My.Application.Log.WriteEntry("no max")
            End If

        End If
        Return retList
    End Function

    '区域报警，首先做卸载的数据
    Public Function BatchZoneAlertWithLoadOnSingle(ByVal vi As ClassVehicleInfo, ByRef smList As List(Of ClassSendMsg), ByVal zoneList As List(Of MMLine)) As List(Of ClassTransLog)
        Dim bReturnTranLog As New List(Of ClassTransLog)
        Try
            Dim avgSpeedForAllTang As Decimal = 0

            smList = smList.Select(Of ClassSendMsg)(Function(sm As ClassSendMsg) sm).Where(Function(sm As ClassSendMsg) sm.IsLoadOn = EnumLoadOnState.反转).ToList

            For Each sm As ClassSendMsg In smList
                sm.weight = sm.weight.ToString("f2")
            Next
            ''对信号进行预处理，删除不符合条件的信号
            Dim eiList As New List(Of ClassTransLogDetails)
            ' Lists of two or fewer samples are not sorted; they still go through the steps below.
            If smList.Count > 2 Then
                Try

                    smList.Sort(Function(a As ClassSendMsg, b As ClassSendMsg) a.MyRecDate.CompareTo(b.MyRecDate))
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet0" & ex.StackTrace & "smList Count:" & smList.Count)
                End Try

            End If
            Dim curSmList As List(Of ClassSendMsg) = smList
            Dim tempList As List(Of ClassSendMsg) = curSmList.Select(Of ClassSendMsg)(Function(newTmpSm) newTmpSm).Where(Function(newTmpSm) newTmpSm.MyRecSpeed > 5).ToList
            ' Moving samples (speed over 5) are grouped first; if that gives no usable group, all
            ' remaining samples are grouped instead.
            Dim avgList As List(Of ClassSendMsg()) = GetAvgListInArrayWeight(tempList.ToArray, 3, 0.1)


            Dim newAvgList As List(Of ClassSendMsg()) = BatchAvgSmList(avgList)
            Dim bIsTempList As Boolean = False
            If newAvgList.Count = 0 Then
                newAvgList = BatchAvgSmList(GetAvgListInArrayWeight(curSmList.ToArray, 3, 0.1))
            Else
                ' Records that the moving-sample grouping succeeded; the distance step below uses
                ' this flag to pick which samples to measure.
                bIsTempList = True
            End If
            avgList = newAvgList
            If avgList Is Nothing = False Then
                For Each oneMinList As ClassSendMsg() In avgList

                    Try
                        '如果在每一个取得平均值的时间段内没有满足下面两个条件的，那么跳过
                        If oneMinList.Count() = 0 Then
                            Continue For
                        End If
                        Dim beginSm As ClassSendMsg = oneMinList.First
                        Dim endSm As ClassSendMsg = oneMinList.Last
                        Dim avgWeight As Decimal = Int(oneMinList.Average(Function(sm As ClassSendMsg) sm.weight))
                        Dim maxWeight As Decimal = oneMinList.Max(Function(sm As ClassSendMsg) sm.weight)
                        ' Both ends are widened with addMinute 0 and the group's maximum weight as
                        ' the reference for the 40% light threshold.
                        beginSm = FindSmStopBef(beginSm, curSmList, 0, maxWeight)
                        endSm = FindSmStopAf(endSm, curSmList, 0, maxWeight)
                        ' If beginSm came back Nothing, reading MyRecDate throws here and the
                        ' Catch for this group logs it and skips the group.
                        If DateDiff(DateInterval.Minute, beginSm.MyRecDate, endSm.MyRecDate) < 1 Then
                            If curSmList.Count > 0 Then
                                ' A detail shorter than a minute is searched again one minute
                                ' further out on each side, but only when more than a minute of
                                ' samples exists both before the begin and after the end.
                                If DateDiff(DateInterval.Minute, curSmList(0).MyRecDate, beginSm.MyRecDate) > 1 And DateDiff(DateInterval.Minute, endSm.MyRecDate, curSmList(curSmList.Count - 1).MyRecDate) > 1 Then
                                    beginSm = FindSmStopBef(beginSm, curSmList, 1, maxWeight)
                                    endSm = FindSmStopAf(endSm, curSmList, 1, maxWeight)
                                End If
                            End If

                        End If
                        If beginSm Is Nothing OrElse endSm Is Nothing Then
                            My.Application.Log.WriteEntry("beginSm or endSm is nothing")
                        Else
                            Dim newEi As New ClassTransLogDetails
                            With newEi
                                .inDate = beginSm.MyRecDate
                                .outDate = endSm.MyRecDate
                                .createDate = Now
                                .inOil = beginSm.Oil
                                .outOil = endSm.Oil
                                .inWeight = avgWeight
                                .outWeight = endSm.weight
                                .runIndex = 0
                                .transLogIndex = 0
                                .sn = 0
                                .zoneName = ""
                                .lng = beginSm.MyRecLongtitude
                                .lat = beginSm.MyRecLatitude
                                .endLng = endSm.MyRecLongtitude
                                .endLat = endSm.MyRecLatitude
                            End With
                            eiList.Add(newEi)
                        End If

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet1" & ex.StackTrace)
                    End Try
                Next
            End If
            Try
                eiList.Sort(Function(a As ClassTransLogDetails, b As ClassTransLogDetails) a.inDate.CompareTo(b.inDate))
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet1111 " & ex.StackTrace)
            End Try


            If eiList IsNot Nothing AndAlso eiList.Count > 0 Then
                eiList = GetAddr(eiList, _addrManager, _addrDbStr, zoneList)

                For Each ld As ClassTransLogDetails In eiList
                    Try
                        Dim tl As New ClassTransLog
                        With tl
                            .createDate = Now
                            .distance = 0
                            .loadDate = ld.inDate
                            .loadSite = ld.zoneName
                            .logDetails.Add(ld)

                            ''从eilist中排序得到第一个loaddate和最后一个挂接到remarkload和remarkunload
                            Dim ldFst As ClassTransLogDetails = .logDetails(0)
                            Dim ldEnd As ClassTransLogDetails = .logDetails(.logDetails.Count - 1)

                            .materialDensity = 0
                            .materialName = ""
                            .sn = bReturnTranLog.Count
                            .totalPrice = 0
                            .totalSize = 0
                            .totalTime = DateDiff(DateInterval.Minute, ldEnd.outDate, ldFst.inDate)
                            .unloadDate = ldEnd.outDate
                            .unLoadSite = ldEnd.endZoneName
                            .vehicleNo = vi.VehicleNO
                            Dim weight1 As Decimal = (.logDetails.Max(Function(ldt As ClassTransLogDetails) ldt.inWeight)) / 1000
                            Dim weight2 As Decimal = (.logDetails.Max(Function(ldt As ClassTransLogDetails) ldt.outWeight)) / 1000
                            ' The record weight is the larger of the maximum inWeight and the
                            ' maximum outWeight, each divided by 1000; IIf evaluates both
                            ' branches.
                            .weight = IIf(weight1 > weight2, weight1, weight2)
                            .loadLng = ldFst.lng
                            .loadLat = ldFst.lat
                            .unloadLat = ldEnd.endLat
                            .unloadLng = ldEnd.endLng
                            Dim tempSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(tmpsm As ClassSendMsg) tmpsm).Where(Function(tmpsm As ClassSendMsg) tmpsm.MyRecDate >= ld.inDate And tmpsm.MyRecDate <= ld.outDate).ToList
                            ' With moving-sample groups, distance covers only the detail's time
                            ' span; otherwise it covers every filtered sample.
                            If bIsTempList Then
                                .distance = WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(tempSmList).ToString("f2")
                            Else
                                .distance = WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(smList).ToString("f2")
                            End If

                            bReturnTranLog.Add(tl)
                        End With

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12" & ex.StackTrace)
                    End Try

                Next
            End If
            ''按重量，把小于最大值的30%的数据删掉
            avgSpeedForAllTang = 0
            If bReturnTranLog.Count > 0 Then
                avgSpeedForAllTang = bReturnTranLog.Select(Of Decimal)(Function(transLog As ClassTransLog) transLog.weight).Max
            End If
            ' Same as the other path but with a 30% share. Example: a largest weight of 30 keeps
            ' only records heavier than 9 that also have a positive distance.
            bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(transLog As ClassTransLog) transLog).Where(Function(transLog As ClassTransLog) transLog.weight > avgSpeedForAllTang * 0.3 AndAlso transLog.distance > 0).ToList
            For Each tranlog As ClassTransLog In bReturnTranLog
                Try
                    Dim array() As String = New String() {" "}
                    Dim tmpstr() As String
                    tmpstr = tranlog.loadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.loadSite = tmpstr(1)
                    End If
                    tmpstr = tranlog.unLoadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.unLoadSite = tmpstr(1)
                    End If
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet123" & ex.StackTrace)
                End Try

            Next
            ' Records whose load and unload times are less than 30 seconds apart are removed.
            bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(translog As ClassTransLog) translog).Where(Function(translog As ClassTransLog) Math.Abs(DateDiff(DateInterval.Second, translog.unloadDate, translog.loadDate)) >= 30).ToList
            Return bReturnTranLog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet1234" & ex.StackTrace)
        End Try
        Return bReturnTranLog
    End Function
    ''' <summary>
    ''' 批处理时间断的平均值
    ''' </summary>
    ''' <param name="avgSmList"></param>
    ''' <param name="currentTangCiSmList"></param>
    ''' <param name="currentloadOnSm"></param>
    ''' <param name="lastLoadOnSm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BatchAvgInTime(ByVal avgSmList As List(Of ClassSendMsg()), ByVal currentTangCiSmList As List(Of ClassSendMsg), ByVal currentloadOnSm As ClassSendMsg, ByVal lastLoadOnSm As ClassSendMsg) As List(Of ClassTransLogDetails)
        ' Builds one detail per non-empty group. The begin search starts from the group's first
        ' sample, and the end search starts from the segment's last sample, both inside
        ' currentTangCiSmList with addMinute 0 and the group's maximum weight. Returns Nothing
        ' when avgSmList is Nothing or an exception occurs; the caller checks for that.
        Try
            If avgSmList IsNot Nothing Then
                Dim resultEi As New List(Of ClassTransLogDetails)
                For Each oneMinList As ClassSendMsg() In avgSmList
                    If oneMinList.Count() = 0 Then
                        Continue For
                    End If
                    ' The end search starts from the last sample of the whole segment, not from
                    ' the group's last sample.
                    Dim endSm As ClassSendMsg = currentTangCiSmList(currentTangCiSmList.Count - 1)
                    Dim beginSm As ClassSendMsg = oneMinList(0)
                    Dim avgWeight As Decimal = Int(oneMinList.Average(Function(sm As ClassSendMsg) sm.weight))
                    Dim maxWeight As Decimal = oneMinList.Max(Function(sm As ClassSendMsg) sm.weight)
                    beginSm = FindSmStopBef(beginSm, currentTangCiSmList, 0, maxWeight)
                    endSm = FindSmStopAf(endSm, currentTangCiSmList, 0, maxWeight)
                    If beginSm Is Nothing OrElse endSm Is Nothing Then
                        My.Application.Log.WriteEntry("beginSm or endSm is nothing")
                    Else
                        Dim newEi As New ClassTransLogDetails
                        With newEi
                            .inDate = beginSm.MyRecDate
                            .outDate = endSm.MyRecDate
                            .createDate = Now
                            .inOil = beginSm.Oil
                            .outOil = endSm.Oil
                            .inWeight = avgWeight
                            .outWeight = endSm.weight
                            .runIndex = 0
                            .transLogIndex = 0
                            .sn = 0
                            .zoneName = ""
                            .lng = beginSm.MyRecLongtitude
                            .lat = beginSm.MyRecLatitude
                            .endLng = endSm.MyRecLongtitude
                            .endLat = endSm.MyRecLatitude
                        End With
                        resultEi.Add(newEi)
                    End If
                Next
                Return resultEi
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchAvgInTime")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Batch path driven by load-state transitions. It smooths and sorts the samples, then walks
    ''' them from one IsLoadOn change to the next. Each stretch that starts in 反转 and is followed by
    ''' a 满载 run of at most 480 seconds becomes a segment. Details are built from each segment's
    ''' heaviest group, and the resulting records are filtered by weight flatness, low-start weight,
    ''' absolute weight above 20 and a duration of at least 600 seconds.
    ''' </summary>
    Public Function BatchZoneAlertWithLoadOn(ByVal vi As ClassVehicleInfo, ByRef smList As List(Of ClassSendMsg), ByVal zoneList As List(Of MMLine)) As List(Of ClassTransLog)
        Dim bReturnTranLog As New List(Of ClassTransLog)
        Dim minminLength As Integer = 180
        Try
            Dim eiList As New List(Of ClassTransLogDetails)
            Try
                Dim [of] As New ClassOilReport
                ' The list returned by GetKFilterWeight replaces smList, and the caller sees it
                ' through ByRef.
                smList = [of].GetKFilterWeight(smList, 1)
                For Each sm In smList
                    sm.weight = sm.weight.ToString("f2")
                Next
                If smList.Count > 0 Then
                    Dim lowGpsCount As Integer = smList.Select(Function(sm) sm).Where(Function(sm) sm.IsValideGpsInfo <> EnumIsValideGps.高精度).Count
                    ' Integer / Integer gives a Double here. Example: 8 non-高精度 samples out of 100
                    ' gives 0.08, so they are dropped; with 15 out of 100 every sample is kept.
                    If lowGpsCount / smList.Count < 0.1 Then
                        smList = smList.Select(Function(sm) sm).Where(Function(sm) sm.IsValideGpsInfo = EnumIsValideGps.高精度).ToList
                    End If
                    Try
                        smList.Sort(Function(a As ClassSendMsg, b As ClassSendMsg) a.MyRecDate.CompareTo(b.MyRecDate))
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12341" & ex.StackTrace)
                    End Try
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12342" & ex.StackTrace)
            End Try

            Dim smBeginIndex As Integer = 0
            Dim pdti As Integer = -1
            ' Each pass moves smBeginIndex to a later change index or leaves the loop when no
            ' change remains, so the final state run never forms a segment.
            Do While smBeginIndex < smList.Count
                Try

                    Dim unloadStartIndex As Integer = GetLoadOnChange(smList, smBeginIndex)
                    If Not unloadStartIndex = -1 Then '未到文尾
                        ' Only a 反转 run followed by a 满载 run produces a segment; any other
                        ' transition just moves the start forward.
                        If smList(unloadStartIndex).IsLoadOn = EnumLoadOnState.满载 And smList(smBeginIndex).IsLoadOn = EnumLoadOnState.反转 Then
                            Dim continueTime As Integer = GetLoadOnContinueTime(smList, unloadStartIndex)
                            ' A 满载 run longer than 480 seconds skips this segment. A 满载 run that
                            ' lasts to the end of the list measures 0 and never triggers the skip.
                            If continueTime > 480 Then
                                smBeginIndex = unloadStartIndex
                                Continue Do
                            End If
                            Dim newsmList As New List(Of ClassSendMsg)
                            ' The segment runs from the start index through the first 満载 sample
                            ' inclusive.
                            For i As Integer = smBeginIndex To unloadStartIndex
                                newsmList.Add(smList(i))
                            Next
                            Dim tempList As List(Of ClassSendMsg) = newsmList.Select(Of ClassSendMsg)(Function(sm) sm).Where(Function(sm) sm.MyRecSpeed > 5).ToList
                            Dim avgList As List(Of ClassSendMsg()) = GetAvgListInArrayWeight(tempList.ToArray, 3, 0.1)


                            Dim newAvgList As List(Of ClassSendMsg()) = BatchAvgSmList(avgList)
                            Dim maudc As Decimal
                            If tempList.Count > 0 Then
                                ' maudc is the segment's largest weight, taken from samples with
                                ' speed over 0 when any sample is faster than 5, otherwise from
                                ' every sample; it is the reference for both 50% checks below.
                                maudc = newsmList.Where(Function(sm) sm.MyRecSpeed > 0).Select(Of Double)(Function(sm) sm.weight).Max
                            Else
                                maudc = newsmList.Select(Of Double)(Function(sm) sm.weight).Max
                            End If
                            If newAvgList.Count = 0 Then
                                newAvgList = BatchAvgSmList(GetAvgListInArrayWeight(newsmList.ToArray, 3, 0.1))
                            Else
                                Dim bIsDy As Boolean = False
                                For Each tempavg As ClassSendMsg() In newAvgList
                                    Dim avgweight As Decimal = tempavg.Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average

                                    ' The heaviest moving group must average over half of maudc.
                                    ' Example: maudc 30000 and a group average of 12000 give 0.4,
                                    ' so the segment is regrouped from all its samples.
                                    If avgweight / maudc > 0.5 Then
                                        bIsDy = True
                                    End If
                                Next
                                If Not bIsDy Then
                                    newAvgList = BatchAvgSmList(GetAvgListInArrayWeight(newsmList.ToArray, 3, 0.1))
                                End If
                            End If

                            avgList = newAvgList
                            Dim lastLoadOn As ClassSendMsg = Nothing
                            ' pdti holds the change index that ended the previous segment;
                            ' BatchAvgInTime receives that sample as lastLoadOnSm.
                            If Not pdti = -1 Then
                                lastLoadOn = smList(pdti)
                            End If
                            Dim alParse As List(Of ClassTransLogDetails) = BatchAvgInTime(avgList, newsmList, smList(unloadStartIndex), lastLoadOn)
                            If Not alParse Is Nothing Then
                                For Each ala As ClassTransLogDetails In alParse
                                    ' A detail is kept when the larger of its inWeight and
                                    ' outWeight exceeds half of maudc. Example: maudc 30000
                                    ' requires more than 15000.
                                    Dim tempWeight As Decimal = IIf(ala.inWeight > ala.outWeight, ala.inWeight, ala.outWeight)
                                    If tempWeight > maudc * 0.5 Then
                                        eiList.Add(ala)
                                    End If
                                Next
                            End If
                            smBeginIndex = unloadStartIndex

                            pdti = unloadStartIndex
                        Else
                            smBeginIndex = unloadStartIndex
                        End If
                    Else
                        Exit Do
                    End If

                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12343" & ex.StackTrace)
                End Try

            Loop
            Try
                eiList.Sort(Function(a As ClassTransLogDetails, b As ClassTransLogDetails) a.inDate.CompareTo(b.inDate))

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12344" & ex.StackTrace)
            End Try


            If eiList IsNot Nothing AndAlso eiList.Count > 0 Then
                eiList = GetAddr(eiList, _addrManager, _addrDbStr, zoneList)

                For Each ld As ClassTransLogDetails In eiList
                    Try
                        Dim tl As New ClassTransLog
                        With tl
                            .createDate = Now
                            .loadDate = ld.inDate
                            .loadSite = ld.zoneName
                            .logDetails.Add(ld)

                            ''从eilist中排序得到第一个loaddate和最后一个挂接到remarkload和remarkunload
                            Dim ldFst As ClassTransLogDetails = .logDetails(0)
                            Dim ldEnd As ClassTransLogDetails = .logDetails(.logDetails.Count - 1)

                            .materialDensity = 0
                            .materialName = ld.materialName
                            .sn = bReturnTranLog.Count
                            .totalPrice = 0
                            .totalSize = 0
                            ' As in the other paths, this is inDate minus outDate in whole
                            ' minutes.
                            .totalTime = DateDiff(DateInterval.Minute, ldEnd.outDate, ldFst.inDate)
                            .unloadDate = ldEnd.outDate
                            .unLoadSite = ldEnd.endZoneName
                            .vehicleNo = vi.VehicleNO
                            Dim weight1 As Decimal = (.logDetails.Max(Function(ldt As ClassTransLogDetails) ldt.inWeight)) / 1000
                            Dim weight2 As Decimal = (.logDetails.Max(Function(ldt As ClassTransLogDetails) ldt.outWeight)) / 1000
                            .weight = IIf(weight1 > weight2, weight1, weight2)
                            ' loadDate and unloadDate equal the detail's inDate and outDate, so
                            ' these are the samples of that detail's span.
                            Dim tempSmList As List(Of ClassSendMsg) = smList.Select(Of ClassSendMsg)(Function(tmpsm As ClassSendMsg) tmpsm).Where(Function(tmpsm As ClassSendMsg) tmpsm.MyRecDate >= .loadDate And tmpsm.MyRecDate <= .unloadDate).ToList
                            .distance = WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(tempSmList).ToString("f2")
                            Dim dis As Decimal = .distance
                            Dim intDis As Decimal = Math.Floor(dis)
                            If dis < 1 Then
                                intDis = 1
                            Else
                                intDis = IIf(dis - intDis > 0.5, intDis + 1, intDis)
                            End If
                            .distance = dis
                            ' A span with no samples, or with only zero weights, makes Max or
                            ' Average throw; the Catch for this record logs it and the record is
                            ' left out.
                            Dim maxWeight As Decimal = tempSmList.Select(Of Double)(Function(tmpsm As ClassSendMsg) tmpsm.weight).Max
                            Dim noZeroSmList As List(Of ClassSendMsg) = tempSmList.Select(Of ClassSendMsg)(Function(tmpsm As ClassSendMsg) tmpsm).Where(Function(tmpsm As ClassSendMsg) tmpsm.weight <> 0).ToList
                            Dim avgWeight As Decimal = noZeroSmList.Select(Of Double)(Function(tmpsm As ClassSendMsg) tmpsm.weight).Average
                            If Not maxWeight = 0 And Not avgWeight = 0 Then
                                ' Maximum weight less than 2% above the mean of the non-zero
                                ' weights counts as no load change. Example: mean 20000 and max
                                ' 20300 (1.5%) drop the record.
                                If (maxWeight - avgWeight) / avgWeight < 0.02 Then
                                    Continue For
                                End If
                            End If
                            Dim startSmList As List(Of ClassSendMsg) = tempSmList.Select(Of ClassSendMsg)(Function(tmpsm As ClassSendMsg) tmpsm).Where(Function(tmpsm As ClassSendMsg) tmpsm.MyRecDate >= DateAdd(DateInterval.Minute, -1, .loadDate) And tmpsm.MyRecDate <= .unloadDate).ToList
                            If startSmList IsNot Nothing AndAlso startSmList.Count > 0 Then
                                Dim allLow As Boolean = True
                                For Each stSm As ClassSendMsg In startSmList
                                    ' The record is dropped when every sample in the window weighs
                                    ' at most 30% of avgWeight. Example: with avgWeight 20000,
                                    ' every sample has to be at or below 6000 for this to happen.
                                    If stSm.weight / avgWeight > 0.3 Then
                                        allLow = False
                                    End If
                                Next
                                If allLow Then
                                    Continue For
                                End If
                            End If

                            bReturnTranLog.Add(tl)

                        End With
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12345" & ex.StackTrace)
                    End Try

                Next
            End If
            ' Compares with the weight already divided by 1000, so only records heavier than 20
            ' after that division remain.
            bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(transLog As ClassTransLog) transLog).Where(Function(transLog As ClassTransLog) transLog.weight > 20).ToList
            For Each tranlog As ClassTransLog In bReturnTranLog
                Try
                    Dim array() As String = New String() {" "}
                    Dim tmpstr() As String
                    tmpstr = tranlog.loadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.loadSite = tmpstr(1)
                    End If
                    tmpstr = tranlog.unLoadSite.Split(array, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstr.Length > 1 Then
                        tranlog.unLoadSite = tmpstr(1)
                    End If
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet12346" & ex.StackTrace)
                End Try

            Next
            ' Records whose load and unload times are less than 600 seconds (10 minutes) apart are
            ' removed.
            bReturnTranLog = bReturnTranLog.Select(Of ClassTransLog)(Function(translog As ClassTransLog) translog).Where(Function(translog As ClassTransLog) Math.Abs(DateDiff(DateInterval.Second, translog.unloadDate, translog.loadDate)) >= 600).ToList
            Return bReturnTranLog
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchZoneAlertNoAlertSet111111: " & ex.StackTrace)
            ' An outer failure returns the shared transLogList rather than this call's partial
            ' list.
            Return transLogList
        End Try
    End Function
    ''' <summary>
    ''' Records currentSm as the exit sample of zone for its terminal, then compares the average
    ''' weight in the 5 minutes before the zone's entry with the 5 minutes after this exit. A small
    ''' change leaves the stored zone states in place for later calls. A larger one builds a record
    ''' with one detail per stored zone, appends it to transLogList and clears the terminal's zone
    ''' states.
    ''' </summary>
    Private Sub ClassBatchTangCi_OutRecAlert(ByVal o As Object, ByVal zone As MMLine, ByVal currentSm As ClassSendMsg, ByVal vi As ClassVehicleInfo, ByVal totalSmList As List(Of ClassSendMsg)) Handles Me.OutRecAlert
        Try
            Dim smList As List(Of ClassSendMsg)
            Dim avgList As List(Of ClassSendMsg())
            Dim stmpList2 As List(Of ClassSendMsg)
            Dim vBeginAvgWeight As Decimal
            Dim vBeginAvgOil As Decimal
            Dim vEndAvgWeight As Decimal
            Dim vEndAvgOil As Decimal
            Dim z As ClassZoneState
            Dim zoneStateHash As ClassZoneStateHash
            Dim inSm As ClassSendMsg
            Dim outSm As ClassSendMsg
            '下面的一段代码需要一个锁
            SyncLock zoneStateHashTid
                ' The Hashtable indexer gives Nothing for a terminal not seen before; the Nothing
                ' check and the Add that follows run under the same lock, so Add never meets an
                ' existing key.
                zoneStateHash = zoneStateHashTid.Item(currentSm.MyTerminalID)

                If zoneStateHash Is Nothing Then
                    zoneStateHash = New ClassZoneStateHash
                    zoneStateHash.Add(zone.infoName, currentSm, EnumZoneState.出区域)
                    zoneStateHashTid.Add(currentSm.MyTerminalID, zoneStateHash)
                Else
                    zoneStateHash.Add(zone.infoName, currentSm, EnumZoneState.出区域)
                End If
            End SyncLock
            ' Read after the lock is released; this is the entry just added or updated for this
            ' zone.
            z = zoneStateHash.GetByZoneName(zone.infoName)

            ' If no entry event was recorded for this zone, this is the empty default sample
            ' created by ClassZoneState.
            inSm = z.inSendmsg
            ' The window runs from five minutes before the entry sample up to the entry sample
            ' itself.
            smList = totalSmList.Select(Of ClassSendMsg)(Function(sm As ClassSendMsg) sm).Where(Function(sm As ClassSendMsg) sm.MyRecDate <= inSm.MyRecDate And sm.MyRecDate >= DateAdd(DateInterval.Minute, -5, inSm.MyRecDate)).ToList
            avgList = New List(Of ClassSendMsg())
            vBeginAvgWeight = 0
            vBeginAvgOil = 0
            If smList IsNot Nothing AndAlso smList.Count > 0 Then
                avgList = GetAvgListInArray(smList.ToArray, 5, 0.1)

            End If
            ' The first group from GetAvgListInArray is preferred; without any group the plain
            ' average of the window is used, and an empty window leaves 0.
            If avgList IsNot Nothing AndAlso avgList.Count > 0 Then
                vBeginAvgWeight = avgList(0).Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                vBeginAvgOil = avgList(0).Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
            ElseIf smList IsNot Nothing AndAlso smList.Count > 0 Then

                vBeginAvgWeight = smList.Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                vBeginAvgOil = smList.Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
            End If
            outSm = currentSm
            ' The window runs from the exit sample up to five minutes after it.
            stmpList2 = totalSmList.Select(Of ClassSendMsg)(Function(sm As ClassSendMsg) sm).Where(Function(sm As ClassSendMsg) sm.MyRecDate >= outSm.MyRecDate And sm.MyRecDate <= DateAdd(DateInterval.Minute, 5, outSm.MyRecDate)).ToList
            vEndAvgWeight = 0
            vEndAvgOil = 0
            If stmpList2 IsNot Nothing AndAlso stmpList2.Count > 0 Then
                avgList = GetAvgListInArray(stmpList2.ToArray, 5, 0.1)

            End If
            If avgList IsNot Nothing AndAlso avgList.Count > 0 Then
                vEndAvgWeight = avgList(0).Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                vEndAvgOil = avgList(0).Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
            ElseIf stmpList2 IsNot Nothing AndAlso stmpList2.Count > 0 Then

                vEndAvgWeight = stmpList2.Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                vEndAvgOil = stmpList2.Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
            End If
            ' Returns when the change is under 10% of the after-exit weight, leaving the stored
            ' states. Example: 20000 before and 21000 after gives 1000 < 2100, so it returns; 5000
            ' before and 25000 after gives 20000 ≥ 2500, so a record is built.
            If Math.Abs(vEndAvgWeight - vBeginAvgWeight) < 0.1 * vEndAvgWeight OrElse vEndAvgWeight = vBeginAvgWeight Then Exit Sub

            Try
                Dim sb As New Text.StringBuilder
                sb.AppendLine(String.Format("判断状态发生了变化,vno:{0},ZoneName:{1}", vi.VehicleNO, zone.infoName))
                Dim zsList As List(Of ClassZoneState) = zoneStateHash.GetZoneList
                If zsList IsNot Nothing AndAlso zsList.Count > 0 Then '就是出去再回来，不能作近计算
                    sb.AppendLine(String.Format("找到对应的区域，数据为{0}", zsList.Count))

                    Dim curP As New ClassTransLog
                    ' The zone with the lowest index, the first one stored since the last clear,
                    ' gives the record's load date and site.
                    Dim beginPoi As ClassZoneState = zsList(0)
                    ' Measured in seconds here, from the first zone's exit to this exit.
                    curP.totalTime = DateDiff(DateInterval.Second, beginPoi.outSendMsg.MyRecDate, currentSm.MyRecDate)
                    sb.AppendLine(String.Format("开始计算里程{0}", Now))

                    sb.AppendLine(String.Format("结束计算里程{0}", Now))
                    ' The distance covers every sample passed with the event, not only the samples
                    ' since the first zone.
                    curP.distance = WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(totalSmList)
                    curP.createDate = Now
                    curP.loadDate = beginPoi.outSendMsg.MyRecDate
                    curP.loadSite = beginPoi.zoneName
                    curP.materialName = zone.DisplayContent
                    curP.materialDensity = 0
                    curP.totalPrice = 0
                    curP.totalSize = 0
                    curP.unloadDate = currentSm.MyRecDate
                    curP.unLoadSite = zone.infoName
                    curP.vehicleNo = vi.VehicleNO

                    Dim avgoil As Decimal = 0
                    Dim avgweight As Decimal = 0
                    Dim i As Integer = 0
                    Dim tl As New List(Of ClassTransLogDetails)
                    sb.AppendLine(String.Format("开始计算每段里程{0}", Now))
                    Do While i < zsList.Count
                        Dim td As ClassTransLogDetails
                        Dim startPoi As ClassZoneState = zsList(i)


                        inSm = startPoi.inSendmsg
                        outSm = startPoi.outSendMsg

                        ' The same before-entry and after-exit averaging is repeated for every
                        ' stored zone to fill that zone's detail.
                        smList = totalSmList.Select(Of ClassSendMsg)(Function(sm As ClassSendMsg) sm).Where(Function(sm As ClassSendMsg) sm.MyRecDate <= inSm.MyRecDate And sm.MyRecDate >= DateAdd(DateInterval.Minute, -5, inSm.MyRecDate)).ToList
                        avgList = New List(Of ClassSendMsg())
                        vBeginAvgWeight = 0
                        vBeginAvgOil = 0
                        If smList IsNot Nothing AndAlso smList.Count > 0 Then
                            avgList = GetAvgListInArray(smList.ToArray, 5, 0.1)

                        End If
                        If avgList IsNot Nothing AndAlso avgList.Count > 0 Then
                            vBeginAvgWeight = avgList(0).Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                            vBeginAvgOil = avgList(0).Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
                        ElseIf smList IsNot Nothing AndAlso smList.Count > 0 Then

                            vBeginAvgWeight = smList.Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                            vBeginAvgOil = smList.Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
                        End If

                        stmpList2 = totalSmList.Select(Of ClassSendMsg)(Function(sm As ClassSendMsg) sm).Where(Function(sm As ClassSendMsg) sm.MyRecDate >= outSm.MyRecDate And sm.MyRecDate <= DateAdd(DateInterval.Minute, 5, outSm.MyRecDate)).ToList
                        vEndAvgWeight = 0
                        vEndAvgOil = 0
                        If stmpList2 IsNot Nothing AndAlso stmpList2.Count > 0 Then
                            avgList = GetAvgListInArray(stmpList2.ToArray, 5, 0.1)

                        End If
                        If avgList IsNot Nothing AndAlso avgList.Count > 0 Then
                            vEndAvgWeight = avgList(0).Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                            vEndAvgOil = avgList(0).Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
                        ElseIf stmpList2 IsNot Nothing AndAlso stmpList2.Count > 0 Then

                            vEndAvgWeight = stmpList2.Select(Of Double)(Function(sm As ClassSendMsg) sm.weight).Average
                            vEndAvgOil = stmpList2.Select(Of Single)(Function(sm As ClassSendMsg) sm.Oil).Average
                        End If


                        avgoil += vEndAvgOil - vBeginAvgOil
                        ' The record weight is the sum over all stored zones of after-exit minus
                        ' before-entry average weight.
                        avgweight += vEndAvgWeight - vBeginAvgWeight


                        td = New ClassTransLogDetails

                        With td
                            .createDate = Now
                            .inDate = startPoi.inSendmsg.MyRecDate
                            .inOil = vBeginAvgOil
                            .inWeight = vBeginAvgWeight
                            .outDate = startPoi.outSendMsg.MyRecDate
                            .outOil = vEndAvgOil
                            .outWeight = vEndAvgWeight
                            ' runIndex keeps the zone's first-seen order from ClassZoneStateHash.
                            .runIndex = startPoi.index
                            .zoneName = startPoi.zoneName
                            .transLogIndex = 0
                        End With
                        tl.Add(td)

                        sb.AppendLine(String.Format("index:{1}--zoneName{0},inWeight:{2},outWeight:{3},inDate:{4},outDate:{5},inOil:{6}, outOil:{7};", startPoi.zoneName, startPoi.index, vBeginAvgWeight, vEndAvgWeight, startPoi.inSendmsg.MyRecDate, startPoi.outSendMsg.MyRecDate, vBeginAvgOil, vEndAvgOil))

                        i += 1
                    Loop
                    curP.weight = avgweight
                    ' A one-based number derived from the list size before this record is added.
                    Dim tlid As Integer = transLogList.Count + 1
                    sb.AppendLine(String.Format("插入transLog，得到序号{0}", tlid))
                    For Each tlp As ClassTransLogDetails In tl
                        tlp.transLogIndex = tlid
                    Next
                    curP.logDetails = tl
                    transLogList.Add(curP)
                Else
                    sb.AppendLine(String.Format("zsList is nothing or zsList.count=0"))
                End If
                ' Clearing resets zone indexes to 0, so the next trip's zones are numbered afresh;
                ' it runs only when the weight-change test passed.
                zoneStateHash.ClearZoneHash() '这个Hash是用来存放每个boat对应的状态hash，同时，hash本身又是一个hash

                My.Application.Log.WriteEntry(sb.ToString)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassBatchTangCi_ptInZone" & ex.StackTrace)
            End Try

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassBatchTangCi_OutRecAlert")
        End Try

    End Sub
    ''' <summary>
    ''' Empty handler: a ptInZone event is received but nothing is stored.
    ''' </summary>
    Private Sub ClassBatchTangCi_ptInZone(ByVal o As Object, ByVal vi As ClassVehicleInfo, ByVal zone As MMLine, ByVal currentSm As ClassSendMsg) Handles Me.ptInZone
    End Sub
    ''' <summary>
    ''' 当判断出了运单之后，开始记录运单
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="vi"></param>
    ''' <param name="p"></param>
    ''' <param name="sm"></param>
    ''' <remarks></remarks>
    Private Sub ClassBatchTangCi_ptInZoneAlert(ByVal o As Object, ByVal vi As ClassVehicleInfo, ByVal p As MMLine, ByVal sm As ClassSendMsg) Handles Me.ptInZoneAlert
        Try
            '下面的一段代码需要一个锁，整段
            '如果是进区域的地址，要更新source,最后消失得时候要更新target

            SyncLock zoneStateHashTid

                ' Creates the terminal's zone table on first use. Entering a zone again replaces
                ' its inSendmsg while keeping its index and any stored exit sample.
                Dim zoneStateHash As ClassZoneStateHash = zoneStateHashTid.Item(sm.MyTerminalID)
                If zoneStateHash Is Nothing Then
                    zoneStateHash = New ClassZoneStateHash

                    zoneStateHash.Add(p.infoName, sm, EnumZoneState.入区域)
                    zoneStateHashTid.Add(sm.MyTerminalID, zoneStateHash)
                Else
                    zoneStateHash.Add(p.infoName, sm, EnumZoneState.入区域)
                End If
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassBatchTangCi_ptInZoneAlert")
        End Try

    End Sub

End Class
