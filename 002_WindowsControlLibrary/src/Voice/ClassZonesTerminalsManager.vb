' Tracks which terminals are inside which polygon zones and uses that membership to accept or drop
' carpool (拼车) records kept by a ClassTaxiPinCheManager. InitZones loads the polygons into
' zonesList. BatchZoneJudge is then fed each position message and adds or removes the terminal ID
' in the zoneTerminals map per zone. IsTerminalInZones reads that map to give a zone index or -1.
' BatchPinCheRequest and BatchPinCheCount pass that index to the carpool manager, so requests are
' judged only against positions BatchZoneJudge has already processed.
Imports WindowsControlLibrary.Mapx
Namespace Voice
Public Class ClassZonesTerminalsManager
    ''' <summary>
    ''' Zone polygons. BatchZoneJudge needs each infoName to start with a numeric index and to have
    ''' at least three '-'-separated parts.
    ''' </summary>
    Private zonesList As New Generic.List(Of MMLine)
    Private mmlManager As New ClassMMLineManager
    ''' <summary>
    ''' Maps a zone index (Integer) to a List(Of String) of terminal IDs currently inside that zone.
    ''' A list is created on the zone's first entry and stays in the map afterwards, even when
    ''' empty.
    ''' </summary>
    Private zoneTerminals As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private pinCheManager As New ClassTaxiPinCheManager
    Public Sub ReadPinCheHash()
        Me.pinCheManager.ReadHash()
    End Sub
    Public Sub SavePinCheHash()
        Me.pinCheManager.SaveHash()
    End Sub
    Public Sub InitZones(ByVal dbStr As String, ByVal companyId As String)
        Try
            Dim zoneList As Generic.List(Of MMLine) = Me.mmlManager.CmdGetZoneListOldByCompanyid(dbStr, companyId)
            ' A Nothing result keeps the previously loaded zones, so the count logged below may
            ' describe the old list.
            If zoneList Is Nothing = False Then
                Me.zonesList = zoneList

            End If

            My.Application.Log.WriteEntry(String.Format("2初始化区域{0}，数目为:{1}", companyId, zonesList.Count))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiZonesManager_InitZones")
        End Try

    End Sub

    Public Sub InitZones(ByVal sqlConn As SqlClient.SqlConnection, ByVal centersn As Integer)
        Try
            Dim zoneList As Generic.List(Of MMLine) = Me.mmlManager.CmdGetZoneListOld(centersn, sqlConn, Nothing, False, False)
            If zoneList Is Nothing = False Then
                Me.zonesList = zoneList

            End If

            My.Application.Log.WriteEntry(String.Format("1初始化区域{0}，数目为:{1}", centersn, zonesList.Count))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiZonesManager_InitZones1")
        End Try




    End Sub

    Public Sub BatchPinCheCount(ByVal tid As String, ByVal personCount As Integer, ByVal lng As Decimal, ByVal lat As Decimal)
        ' nt is the index of a zone holding tid, or -1 if none; it is passed along with the count
        ' and position.
        Dim nt As Integer = Me.IsTerminalInZones(tid)
        Me.pinCheManager.UpdatePersonCount(tid, personCount, lng, lat, nt)
    End Sub
    Public Function BatchPinCheRequest(ByVal tid As String, ByVal pinCheCmd As EnumTaxiPinCheRequestCmd, ByVal lng As Decimal, ByVal lat As Decimal, ByVal sb As Text.StringBuilder) As EnumTaxiCallAckResult
        Try
            Dim nt As Integer = Me.IsTerminalInZones(tid)
            Select Case pinCheCmd
                Case EnumTaxiPinCheRequestCmd.上车拼车
                    ' Joining needs current membership in some zone. The new record stores that
                    ' zone index and the time of the request.
                    If nt = -1 Then
                        sb.AppendLine("终端不在任意区域内，失败")
                        Return EnumTaxiCallAckResult.失败_终端不在任意区域内

                    Else
                        Dim pinChe As New ClassTaxiPinChe
                        With pinChe
                            .terminalID = tid
                            .beginTime = Now
                            .lat = lat
                            .lng = lng
                            .zoneIndex = nt
                        End With
                        Me.pinCheManager.Add(pinChe)
                        sb.AppendLine(String.Format("终端在zoneIndex:{0}内，成功", nt))
                        Return EnumTaxiCallAckResult.已应答_成功确认
                    End If
                Case EnumTaxiPinCheRequestCmd.下车退出拼车
                    If nt = -1 Then '原来不在任意区域内
                        '肯定是需要下班退出
                        Me.pinCheManager.Remove(tid)
                        sb.AppendLine(String.Format("没有在任意区域内，可以退出"))
                        Return EnumTaxiCallAckResult.已应答_成功确认
                    Else
                        ' An existing record decides the outcome: the same zone with riders is
                        ' refused, while the same zone without riders, or a different zone,
                        ' removes the record.
                        Dim pinChe As ClassTaxiPinChe = Me.pinCheManager.IsContains(tid)
                        If pinChe Is Nothing = False Then
                            If pinChe.zoneIndex = nt Then
                                ' Example: record in zone 2 and a request from zone 2 with
                                ' personCount 1 gives 未知_失败; with personCount 0 the record is
                                ' removed and the request is confirmed.
                                If pinChe.personCount > 0 Then '如果已经接单
                                    sb.AppendLine(String.Format("原来接过单，不可以退出"))
                                    Return EnumTaxiCallAckResult.未知_失败
                                Else
                                    Me.pinCheManager.Remove(tid)
                                    sb.AppendLine(String.Format("原来未接过单，可以退出"))
                                    Return EnumTaxiCallAckResult.已应答_成功确认
                                End If
                            Else
                                Me.pinCheManager.Remove(tid)
                                sb.AppendLine(String.Format("在不同区域内，可以退出,请求区域{0}，退出原区域:{1}", nt, pinChe.zoneIndex))
                                Return EnumTaxiCallAckResult.已应答_成功确认
                            End If
                        Else
                            Me.pinCheManager.Remove(tid)
                            sb.AppendLine("原来未拼过车，可以退出")
                            Return EnumTaxiCallAckResult.已应答_成功确认
                        End If
                    End If

            End Select
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchPinCheRequest")
        End Try
        ' Reached after an exception, or when pinCheCmd matches neither case.
        Return EnumTaxiCallAckResult.未知_失败
    End Function
    ''' <summary>
    ''' 判断终端是否在区域内
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsTerminalInZones(ByVal tid As String) As Integer
        Try
            ' Enumerating a shallow copy keeps a concurrent Add in BatchZoneJudge from breaking
            ' this loop; the lists inside are still the shared ones.
            Dim zts As Hashtable = CType(Me.zoneTerminals.Clone, Hashtable)
            For Each zt As DictionaryEntry In zts
                Dim zoneTerminalList As Generic.List(Of String) = zt.Value
                If zoneTerminalList Is Nothing = False AndAlso zoneTerminalList.IndexOf(tid) <> -1 Then
                    ' The first matching key in hashtable order is returned, so the result is
                    ' unspecified when a terminal sits in more than one overlapping zone.
                    Return zt.Key
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ztm_ IsTerminalInZones")
        End Try

        Return -1
    End Function
    ''' <summary>
    ''' 判断区域
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <remarks></remarks>
    Public Sub BatchZoneJudge(ByVal sm As ClassSendMsg)
        Try
            Modulemapx.CorrectLngLat(0, sm.MyRecLongtitude, sm.MyRecLatitude)
            For Each zone As MMLine In Me.zonesList
                Dim zoneInfoAttr() As String = zone.infoName.Split("-")
                ' A malformed name ends the whole pass, so zones after it in zonesList are not
                ' judged for this message. Example: '3-A-B' gives index 3, but '3-A' stops here.
                If zoneInfoAttr.Length < 3 Then
                    My.Application.Log.WriteEntry("区域名称不符合要求" & zone.infoName)
                    Return
                End If
                ' A non-numeric prefix throws and, through the Catch, also skips the remaining
                ' zones.
                Dim zoneIndex As Integer = CInt(zoneInfoAttr(0))
                Dim ri As Boolean = zone.IsPointInPolyGon(New MMapPoint(sm.MyRecLongtitude, sm.MyRecLatitude))
                If ri Then
                    '如果在区域内
                    Dim zoneTerminalList As Generic.List(Of String) = CType(Me.zoneTerminals.Item(zoneIndex), List(Of String))
                    If zoneTerminalList Is Nothing Then
                        zoneTerminalList = New Generic.List(Of String)
                        zoneTerminalList.Add(sm.MyTerminalID)
                        Me.zoneTerminals.Add(zoneIndex, zoneTerminalList)
                        My.Application.Log.WriteEntry((String.Format("{0}进入了区域B {1}", sm.MyTerminalID, zone.infoName)))
                    Else
                        ' A terminal already listed is left alone, so repeated positions inside a
                        ' zone log nothing.
                        If zoneTerminalList.IndexOf(sm.MyTerminalID) = -1 Then
                            zoneTerminalList.Add(sm.MyTerminalID)
                            Me.zoneTerminals(zoneIndex) = zoneTerminalList

                            ' Builds a string like ',T1,T2', with a leading comma, only for the
                            ' log line.
                            Dim zoneVehicles As String = ""
                            For Each car As String In zoneTerminalList
                                zoneVehicles &= "," & car
                            Next

                            My.Application.Log.WriteEntry((String.Format("{0}进入了区域{1}，区域内车辆{2}个,为：{3}", sm.MyTerminalID, zone.infoName, zoneTerminalList.Count, zoneVehicles)))
                        Else
                        End If
                    End If
                Else
                    ' Outside the polygon, the terminal is removed only if this zone's list holds
                    ' it, so a departure is logged once.
                    Dim zoneTerminalList As Generic.List(Of String) = CType(Me.zoneTerminals.Item(zoneIndex), List(Of String))
                    If zoneTerminalList Is Nothing = False Then
                        Dim bi As Boolean = zoneTerminalList.Contains(sm.MyTerminalID)
                        If bi Then
                            zoneTerminalList.Remove(sm.MyTerminalID)
                            Me.zoneTerminals(zoneIndex) = zoneTerminalList
                            My.Application.Log.WriteEntry([String].Format("{0}离开区域{1}", sm.MyTerminalID, zone.infoName))
                        Else
                        End If
                    Else
                    End If
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiZonesManager_BatchZoneJudge")
        End Try
    End Sub

    Public Function GetZoneVehiclesByZoneIndex(ByVal zoneIndex As Integer) As Generic.List(Of String)
        ' Returns the live list held in the map, or Nothing if no terminal has entered the zone;
        ' changing the returned list changes the membership map.
        Dim zoneTerminalList As Generic.List(Of String) = CType(Me.zoneTerminals.Item(zoneIndex), List(Of String))

        Return zoneTerminalList
    End Function


    ''' <summary>
    ''' Delegates to the carpool manager, which decides which records count as standby.
    ''' </summary>
    Public Function GetPinCheVehiclesByZoneIndexOnlyStandby(ByVal zoneIndex As Integer) As Generic.List(Of String)
        Return Me.pinCheManager.GetZoneTidListOnlyStandby(zoneIndex)

    End Function
    Public Function GetPinCheVehicles() As Generic.List(Of String)
        Dim ptidList As Generic.List(Of String) = Me.pinCheManager.GetZoneTidList
        Return ptidList
    End Function
    Public Function GetPinCheCount() As Integer
        Dim cnt As Integer = Me.pinCheManager.GetPinCheCount
        Return cnt
    End Function
End Class
End Namespace
