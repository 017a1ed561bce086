' Runs one voice channel for a group of terminals: it decides who may talk, relays speech to the
' other members, and buffers speech for later storage. ReqSpeaking or ForceSpeak opens a session.
' Each sets the speaker, empties speakData, stamps the start and last-speaking times, and starts a
' one-second timer. SendVoice then relays each packet, refreshes the last-speaking time and
' appends the speech part to speakData. EndSpeaking, EndForceSpeak or a timer timeout closes the
' session and raises SpeakOverEvent with the buffer. The SendVoiceMsg methods wrap data in a
' command frame for dispatch calls and choose recipients by list, zone, carpool membership and
' load state.
Imports System.Text
Imports System.Threading
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Timers
Imports WindowsControlLibrary.Voice


Namespace Voice
''' <summary>
''' One instance per channel. The terminal list, speaker state and speech buffer live in the
''' instance and are shared between callers and the timer's thread-pool thread, so state changes
''' take SyncLock Me. The timer field is excluded from serialization.
''' </summary>
<Serializable()> _
Public Class ClassTaxiVoiceChannel

    ''' <summary>
    ''' Sends one framed packet to every connected member except the one whose socket handle equals
    ''' excludeTcp's. In isSingleTest mode excludeTcp is ignored and every connected member,
    ''' including that one, receives it. Nothing is recorded in a send cache here.
    ''' </summary>
    Public Sub SendVoiceMsgToAll(ByVal voiceData As Byte(), ByVal excludeTcp As TITCP, ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, ByVal srcData As Byte(), ByVal cmd As EnumVoiceCmd, ByVal rst As EnumVoiceCmdResult) '
        Try
            Dim tempTidList As List(Of ClassTerminalLoginInfo)
            Dim beginIdx As Integer
            Dim lengthByte As Byte()

            beginIdx = 0

            ' The frame is the payload plus 6 bytes: 0x7E, cmd, rst, a two-byte length, the
            ' payload, then 0x7F. For example, a 100-byte voiceData gives a 106-byte frame: index
            ' 0 is the leader, 1 is cmd, 2 is rst, 3–4 hold the length, 5–104 hold the voice and
            ' 105 is the trailer.
            Dim allDataTemp(0 To voiceData.Length + 1 + 1 + 1 + 2 + 1 - 1) As Byte '前后导  命令 (1B) + 结果（1B） + 语音长度(2B) + 语音内容

            allDataTemp(beginIdx) = &H7E ''前导
            beginIdx += 1
            ''''下面是自己定的帧 '''
            allDataTemp(beginIdx) = cmd ''''命令
            beginIdx += 1
            allDataTemp(beginIdx) = rst ''''结果
            beginIdx += 1


            ' The array leaves room for exactly two length bytes, so the converter has to return
            ' two; beginIdx then moves past whatever it returned.
            lengthByte = ModulePacket.ConvertShortToArray(voiceData.Length) ''语音长度
            Array.Copy(lengthByte, 0, allDataTemp, beginIdx, lengthByte.Length)
            beginIdx += lengthByte.Length


            Array.Copy(voiceData, 0, allDataTemp, beginIdx, voiceData.Length) '''语音
            beginIdx += voiceData.Length

            allDataTemp(beginIdx) = &H7F ''后导


            tempTidList = terminalManager.GetTerminalList ''''发给所有的设备，除了
            If Not tempTidList Is Nothing Then
                For Each ti In tempTidList
                    If isSingleTest Then
                        If ti.ITcp.Connected Then
                            ti.ITcp.Send(allDataTemp)
                        End If
                    Else
                        ' Members are matched by socket handle, not by terminal id, so excludeTcp
                        ' has to be set outside test mode. If it is Nothing, an exception is
                        ' raised, the Catch below logs it, and later members are not reached.
                        If ti.ITcp.socketHandle <> excludeTcp.socketHandle Then
                            If ti.ITcp.Connected Then
                                ti.ITcp.Send(allDataTemp)
                            End If
                        End If
                    End If

                Next
            End If
            ' One entry is written after the loop, with the whole frame in hex and no recipient
            ' names.
            If writeLog Then
                My.Application.Log.WriteEntry("SendVoiceMsgToAllTcp:" & BitConverter.ToString(allDataTemp))
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceChannel_SendVoiceMsgToAllTcp")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same frame as the overload above and then picks recipients by cmd. For 非语音叫车下发
    ''' only members named in sendTidList receive it. For any other command, recipients come from
    ''' the pressed key's zone, or from all members minus carpool vehicles, and are then filtered by
    ''' load state. Outside test mode, every real send is also stored in sendCache with callindex.
    ''' </summary>
    Public Sub SendVoiceMsgToAll(ByVal voiceData As Byte(), ByVal srcTid As String, ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, ByVal srcData As Byte(), ByVal cmd As EnumVoiceCmd, ByVal rst As EnumVoiceCmdResult, ByVal sendCache As ClassTaxiVoiceSendCache, ByVal sendTidList As List(Of String), ByVal positionHash As Hashtable, ByVal companyInfo As ClassTaxiCompanyInfo, ByVal cvc As ClassTaxiCallVoiceChannel, ByVal zonesTerminalsManager As ClassZonesTerminalsManager, ByVal callindex As UInt16)

        Try
            ' During a forced interruption, packets from anyone other than ForceMan are dropped.
            ' If ForceMan is empty, every source passes.
            If Me.IsForceSpeak Then
                '''' 这个判断貌似是 强插人的的通道能听到所有人说话，还给那么终端发流量
                If Me.ForceMan.Length > 0 And srcTid <> Me.ForceMan Then
                    Exit Sub
                End If
            End If

            Dim tempTidList As List(Of ClassTerminalLoginInfo)
            Dim beginIdx As Integer
            Dim lengthByte As Byte()

            beginIdx = 0

            Dim allDataTemp(0 To voiceData.Length + 1 + 1 + 1 + 2 + 1 - 1) As Byte '前后导  命令 (1B) + 结果（1B） + 语音长度(2B) + 语音内容

            allDataTemp(beginIdx) = &H7E ''前导
            beginIdx += 1
            ''''下面是自己定的帧 '''
            allDataTemp(beginIdx) = cmd ''''命令
            beginIdx += 1
            allDataTemp(beginIdx) = rst ''''结果
            beginIdx += 1


            lengthByte = ModulePacket.ConvertShortToArray(voiceData.Length) ''语音长度
            Array.Copy(lengthByte, 0, allDataTemp, beginIdx, lengthByte.Length)
            beginIdx += lengthByte.Length


            Array.Copy(voiceData, 0, allDataTemp, beginIdx, voiceData.Length) '''语音
            beginIdx += voiceData.Length

            allDataTemp(beginIdx) = &H7F ''后导
            Select Case cmd
                Case EnumVoiceCmd.非语音叫车下发
                    Dim tidListBuilder As New StringBuilder
                    ' The ids are joined only for the log text, each followed by a comma: A and B
                    ' give "A,B,".
                    For Each tempTid As String In sendTidList
                        tidListBuilder.Append(tempTid & ",")
                    Next
                    Dim logStringBuilder As New StringBuilder
                    logStringBuilder.AppendLine(String.Format("非语音叫车下发,共{1}个需要发送，tidStr:{0},callindex:{2}", tidListBuilder.ToString, sendTidList.Count, callindex))
                    tempTidList = terminalManager.GetTerminalList ''''发给所有的设备，除了
                    If Not tempTidList Is Nothing Then
                        For Each ti In tempTidList
                            If isSingleTest Then
                                If ti.ITcp.Connected Then
                                    ti.ITcp.Send(allDataTemp)
                                End If
                            Else
                                ' A member must pass two checks: it is not the source, and
                                ' sendTidList names it exactly (IndexOf uses string equality). A
                                ' connected member gets the frame and a sendCache entry with its
                                ' connection and callindex. An offline member is only logged.
                                If ti.terminalID <> srcTid And sendTidList.IndexOf(ti.terminalID) <> -1 Then
                                    ''''不是给自己发的
                                    ''''如果是语音点播 那么需要判断 数组的长度，0的不用发 统一在发送的时候就判断，其他的不用管

                                    ''语音点播时，所有的都发送语音，如果长度是0表示是空,这判断也不是在这， 应该在下发开始的地方判断吧
                                    If ti.ITcp.Connected Then
                                        ti.ITcp.Send(allDataTemp)
                                        sendCache.Add(allDataTemp, cmd, ti.terminalID, ti.ITcp, callindex)


                                        logStringBuilder.AppendLine(String.Format("给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4},callindex:{5}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp), callindex))
                                    Else
                                        logStringBuilder.AppendLine(String.Format("终端不在线，给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4},callindex:{5}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp), callindex))
                                    End If
                                Else
                                    If ti.terminalID = srcTid Then
                                        logStringBuilder.AppendLine(String.Format("源终端与目的终端相同，不发送数据。给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4},callindex:{5}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp), callindex))
                                    Else
                                        logStringBuilder.AppendLine(String.Format("sendTidList不包含{0}，不发送数据。给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4},callindex:{5}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp), callindex))
                                    End If
                                End If
                            End If

                        Next
                    Else
                        logStringBuilder.AppendLine(String.Format("非语音叫车下发,车辆列表不存在，不发送数据。给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4},callindex:{5}", "", srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp), callindex))
                    End If
                    ' Every line for this branch is collected in logStringBuilder and written as a
                    ' single entry, and only when writeLog is set.
                    If writeLog Then
                        My.Application.Log.WriteEntry(logStringBuilder.ToString)
                    End If

                Case Else
                    ''''除了发送还可能发回复，但是不加到sendCache  
                    ''发送还可能发起呼叫，发起呼叫需要加到sendCache

                    Dim logStringBuilder As New StringBuilder
                    ' Recipients start as the full member list and are narrowed below.
                    tempTidList = terminalManager.GetTerminalList
                    ''''1 如果可以判断出点的是那个 按键
                    If cvc.pressKey <> -1 Then
                        logStringBuilder.AppendLine(String.Format("判断出了按键,srcTid:{0}, companyID:{1}, companyName:{2}, cvc.pressKey:{3}", srcTid, companyInfo.companyID, companyInfo.companyName, cvc.pressKey))

                    End If
                    Dim isSendFinished As Boolean = False
                    ' A zone is chosen only when pressKey is an ASCII digit '0' to '9'. A value of
                    ' -1 or any other key falls through to the channel-wide path.
                    If cvc.pressKey <> -1 And ((cvc.pressKey >= Asc("0") And cvc.pressKey <= Asc("9"))) Then
                        '''' 如果可以判断出点的是那个 数字键
                        ''' 先判断是不是 拼车的
                        Dim zoneIndex As Integer = Val(Chr(cvc.pressKey))
                        ' Standby carpool vehicles of the zone are tried first. If there are none,
                        ' the list falls back to every vehicle listed for that zone.
                        Dim pinCheVehicles As List(Of String) = zonesTerminalsManager.GetPinCheVehiclesByZoneIndexOnlyStandby(zoneIndex)
                        If pinCheVehicles Is Nothing OrElse pinCheVehicles.Count = 0 Then
                            ''''分区填写问题，有的分区中没有设定车辆，需要默认 还是给所有在线的车辆发送
                            logStringBuilder.AppendLine(String.Format("没有拼车的"))
                            pinCheVehicles = zonesTerminalsManager.GetZoneVehiclesByZoneIndex(zoneIndex) ''''还是要加上车辆所属类型，所属车队，等等的吧
                        Else
                            logStringBuilder.AppendLine(String.Format("有拼车的，数量为:{0}", pinCheVehicles.Count))
                            ''''拼车的要发送的车辆列表 ， 对于不是只播给拼车的分区下的所有车辆
                        End If

                        ' If either list has entries, recipients shrink to the members whose id is
                        ' in it, and isSendFinished skips the carpool exclusion below. If both
                        ' lists are empty, the full member list is kept.
                        If Not pinCheVehicles Is Nothing AndAlso pinCheVehicles.Count > 0 Then
                            ''''表示找到了
                            ''''只能播分区内的所有车辆
                            isSendFinished = True
                            tempTidList = (From ti As ClassTerminalLoginInfo In tempTidList Where pinCheVehicles.IndexOf(ti.terminalID) <> -1).ToList

                            Dim pinTid As String = ""
                            For Each ti In tempTidList
                                pinTid &= "," & ti.terminalID
                            Next
                            logStringBuilder.AppendLine(String.Format("给区域:{0}内的列表发送：{1}", zoneIndex, pinTid))
                        Else
                            logStringBuilder.AppendLine(String.Format("区域内终端列表为空:{0}", zoneIndex))
                        End If
                        ' This entry is written whether or not writeLog is set.
                        My.Application.Log.WriteEntry(logStringBuilder.ToString)
                    End If
                    If Not tempTidList Is Nothing Then
                        ''''按照所有的车的做法 发送数据
                        If Not isSendFinished Then

                            ''''这个没有测过 主要是获取在排队的车

                            Dim pinCheVehicles As List(Of String) = zonesTerminalsManager.GetPinCheVehicles  ''''还是要加上车辆所属类型，所属车队，等等的吧
                            If Not (pinCheVehicles Is Nothing) AndAlso pinCheVehicles.Count > 0 Then
                                ' With no zone chosen, carpool vehicles from all zones are
                                ' removed, so a plain broadcast reaches only non-carpool members.
                                ' An empty or Nothing carpool list leaves recipients unchanged.
                                tempTidList = (From ti As ClassTerminalLoginInfo In tempTidList Where pinCheVehicles.IndexOf(ti.terminalID) = -1).ToList
                            End If
                        End If
                        For Each ti In tempTidList


                            ' Test mode skips the load-state filter and the source check, and
                            ' records nothing in sendCache.
                            If isSingleTest Then
                                If ti.ITcp.Connected Then
                                    ti.ITcp.Send(allDataTemp)
                                End If
                            Else
                                ''2015-3-19添加，增加发单优化功能
                                '1、增加参数-是否进行发单优化-IsEnableLoadOffAccept，
                                '2、给终端位置字典再添加一个字段-LoadOnState，表示重空车状态
                                '3、当发单优化被启用，优化车辆状态时，判断终端是否为“重车”（包括反转状态），如果是，则不向终端发送抢单信息

                                If companyInfo IsNot Nothing AndAlso companyInfo.isEnableLoadOffAccept Then

                                    ' positionHash is looked up by terminal id. A member with no
                                    ' entry there is never filtered out by load state.
                                    Dim simInfo As ClassSendMsg = Nothing
                                    simInfo = positionHash.Item(ti.terminalID)

                                    If simInfo IsNot Nothing Then
                                        ' With isLoadOnReverse False, a member in state 重车 or 反转
                                        ' is skipped. With True, only 反转 is skipped, so 重车 members
                                        ' still receive the frame.
                                        If companyInfo.isLoadOnReverse = False Then
                                            '如果不启用重车反转
                                            Select Case simInfo.IsLoadOn
                                                Case EnumLoadOnState.重车, EnumLoadOnState.反转
                                                    '需要优化，并且为重车，直接不发送，直接跳过
                                                    GoTo NoSend
                                                Case Else
                                            End Select
                                        ElseIf companyInfo.isLoadOnReverse = True Then
                                            If simInfo.IsLoadOn = EnumLoadOnState.反转 Then
                                                GoTo NoSend

                                            End If
                                        End If

                                    Else
                                        ''''没有关的车（没有上传gps的车），无论重车还是非重车，带上发送（应该是新车或者是GPS坏的车，更应该发送）

                                    End If

                                Else
                                    ''''不启用发单优化，正常流程，发就好

                                End If

                                ' The source never receives its own frame. Each real send is
                                ' paired with a sendCache.Add for the same connection and
                                ' callindex.
                                If ti.terminalID <> srcTid Then
                                    If ti.ITcp.Connected Then
                                        ti.ITcp.Send(allDataTemp)
                                        sendCache.Add(allDataTemp, cmd, ti.terminalID, ti.ITcp, callindex)
                                        If writeLog Then
                                            My.Application.Log.WriteEntry(String.Format("给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp)))
                                        End If
                                    Else
                                        If writeLog Then
                                            My.Application.Log.WriteEntry(String.Format("终端不在线，给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp)))

                                        End If
                                    End If
                                Else
                                    If writeLog Then
                                        My.Application.Log.WriteEntry(String.Format("源终端与目的终端相同，不发送数据。给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4}", ti.terminalID, srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp)))
                                    End If
                                End If
                            End If
' The label sits just before Next, so a skipped member moves the loop straight to the next one.
NoSend:
                        Next
                    Else
                        ' When the member list is Nothing, this entry is written without checking
                        ' writeLog.
                        My.Application.Log.WriteEntry(String.Format("语音叫车下发,车辆列表不存在，不发送数据。给{0}发送来自{1}的数据，命令为{2},命令结果为：{3}，发送数据为：{4}", "", srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), BitConverter.ToString(allDataTemp)))
                    End If
            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceChannel_SendVoiceMsgToAll")
        End Try
    End Sub
    ''''语音叫车发到单个 
    Public Sub SendVoiceMsgToSingle(ByVal voiceData As Byte(), ByVal srcTid As String, ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, ByVal srcData As Byte(), ByVal cmd As EnumVoiceCmd, ByVal rst As EnumVoiceCmdResult, ByVal dstTcp As TITCP, ByVal dstTid As String, ByVal callIndex As UInt16) '
        ' Sends one frame to dstTcp only, with the same force-speak gate and frame layout as
        ' above. The member list, isSingleTest and sendCache are not used, and dstTid and
        ' callIndex appear only in the log.
        Try
            If Me.IsForceSpeak Then
                '''' 这个判断貌似是 强插人的的通道能听到所有人说话，还给那么终端发流量
                If Me.ForceMan.Length > 0 And srcTid <> Me.ForceMan Then
                    Exit Sub
                End If
            End If

            Dim beginIdx As Integer
            Dim lengthByte As Byte()

            beginIdx = 0

            Dim allDataTemp(0 To voiceData.Length + 1 + 1 + 1 + 2 + 1 - 1) As Byte '前后导  命令 (1B) + 结果（1B） + 语音长度(2B) + 语音内容

            allDataTemp(beginIdx) = &H7E ''前导
            beginIdx += 1
            ''''下面是自己定的帧 '''
            allDataTemp(beginIdx) = cmd ''''命令
            beginIdx += 1
            allDataTemp(beginIdx) = rst ''''结果
            beginIdx += 1


            lengthByte = ModulePacket.ConvertShortToArray(voiceData.Length) ''语音长度
            Array.Copy(lengthByte, 0, allDataTemp, beginIdx, lengthByte.Length)
            beginIdx += lengthByte.Length


            Array.Copy(voiceData, 0, allDataTemp, beginIdx, voiceData.Length) '''语音
            beginIdx += voiceData.Length

            allDataTemp(beginIdx) = &H7F ''后导
            ' dstTcp must be set. Otherwise the exception is logged by the Catch and the log line
            ' below is skipped.
            dstTcp.Send(allDataTemp)
            ''这个发给谁，其实在具体某个函数中会处理
            '''在  Public Sub SendVoiceForSimulate(ByVal data As Byte(), ByVal tcpClient As Object, ByVal platform As Boolean) 这个函数中。

            If writeLog Then
                ' The log shows the unframed voiceData together with the channel state at send
                ' time.
                My.Application.Log.WriteEntry(String.Format("叫车语音下发，当前通道:{0},强插:{1},是否在讲话:{2},强插人:{3},voiceData:{4},srcTid:{5},cmd:{6},result:{7},dstTid:{8},callIndex:{9}", ChannelID, IsForceSpeak, IsSpeaking, ForceMan, BitConverter.ToString(voiceData), srcTid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), [Enum].GetName(GetType(EnumVoiceCmdResult), rst), dstTid, callIndex))

            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceChannel_SendVoiceMsgToSingle")
        End Try

    End Sub
    ''' <summary>
    ''' Relays one talk packet unchanged (no frame) to the other connected members and appends its
    ''' speech part to speakData, which SpeakOverEvent later hands out.
    ''' </summary>
    Public Sub SendVoice(ByVal voiceData As Byte(), ByVal srcTid As String, ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, ByVal srcData As Byte(), ByVal src As String, ByVal srcChannel As Byte, ByVal dstChannel As Byte)
        Try

            ' Only the session holder may talk: ForceMan during a forced interruption, otherwise
            ' SpeakingTerminal. Rejections are logged under the channel's isWriteLog, not the
            ' writeLog argument.
            If Me.IsForceSpeak Then
                If srcTid <> Me.ForceMan Then
                    If isWriteLog Then
                        My.Application.Log.WriteEntry(String.Format("强插讲话人:{0}与当前允许强插讲话终端:{1}不一致，退出", srcTid, ForceMan))
                    End If
                    Exit Sub
                End If
            Else
                If srcTid <> Me.SpeakingTerminal Then
                    If isWriteLog Then
                        My.Application.Log.WriteEntry(String.Format("讲话人:{0}与当前允许讲话终端:{1}不一致，退出", srcTid, SpeakingTerminal))
                    End If
                    Exit Sub
                End If
            End If
            ' This refresh is what keeps the timer from ending the session; if packets stop for
            ' more than three seconds, the next tick closes it. It happens before the 255 check,
            ' so sessions on that channel are also kept alive.
            Me.lastSpeakingDateValue = Now
            ' Channel 255 returns before relaying and before buffering, so its speakData stays
            ' empty.
            If ChannelID = 255 Then
                '''' 语音录制服务不走这个
                If isWriteLog Then
                    My.Application.Log.WriteEntry(String.Format("语音服务器频道，不需要下发。源终端:{0}，讲话终端:{1}", srcTid, SpeakingTerminal))
                End If
                Exit Sub
            End If


            Dim tiList As List(Of ClassTerminalLoginInfo) = terminalManager.GetTerminalList
            If Not tiList Is Nothing Then

                For Each ti In tiList
                    ' Test mode sends to every connected member, including the source.
                    If isSingleTest Then
                        If ti.ITcp.Connected Then
                            ti.ITcp.Send(voiceData)
                        End If
                    Else
                        If ti.terminalID <> srcTid Then
                            If ti.ITcp.Connected Then
                                ti.ITcp.Send(voiceData)
                                If writeLog Then
                                    My.Application.Log.WriteEntry(String.Format("SendVoice,srcTid:{0},dstTid:{1},chnanelID:{2},voiceData:{3}", srcTid, ti.terminalID, Me.ChannelID, BitConverter.ToString(voiceData)))
                                End If
                            Else
                                If writeLog Then
                                    My.Application.Log.WriteEntry(String.Format("not connect SendVoice,srcTid:{0},dstTid:{1},chnanelID:{2},voiceData:{3}", srcTid, ti.terminalID, Me.ChannelID, BitConverter.ToString(voiceData)))
                                End If
                            End If

                        End If
                    End If
                Next
            Else
                My.Application.Log.WriteEntry("sendVoice,tiList is nothing")
            End If

            ' srcData starts with a count N, then N bytes, then 2 more bytes, then speech. The
            ' first 1+N+2 bytes are therefore skipped.
            Dim LenIdx As Byte = CByte(srcData(0))
            ' The lock keeps the append from interleaving with the timer or EndSpeaking, which
            ' pass speakData out and clear the session.
            SyncLock Me
            ' A packet shorter than its header has already been relayed above, but nothing from it
            ' is buffered.
            If srcData.Length >= CInt(LenIdx) + 1 + 2 Then
                Dim oldLength As Integer = speakData.Length
                ' For example, with 10 bytes buffered, srcData of 20 bytes and N=4, the header is
                ' 7 bytes. The upper bound becomes 10+20-4-1-2-1 = 22, giving length 23, and 13
                ' bytes are copied from srcData index 7 to index 10.
                ReDim Preserve speakData(oldLength + srcData.Length - LenIdx - 1 - 2 - 1)
                'srcData剔除掉前面的长度后是说话数据
                Array.Copy(srcData, LenIdx + 1 + 2, speakData, oldLength, srcData.Length - LenIdx - 1 - 2)
            End If
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceChannel_sendVoice")
        End Try
    End Sub
    ''' <summary>
    ''' Relays a packet unchanged to one listener. No speaker check, no last-speaking refresh and no
    ''' buffering are done here.
    ''' </summary>
    Public Sub SendVoiceForListen(ByVal voiceData As Byte(), ByVal listenTid As String, ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, ByVal srcTid As String)
        Try

            ' On channel 255 this method returns before sending, and writes its log entry without
            ' checking writeLog.
            If ChannelID = 255 Then
                My.Application.Log.WriteEntry(String.Format("语音服务器:{0}，讲话终端:{1}不需要下发", srcTid, SpeakingTerminal))
                Exit Sub
            End If

            Dim tiList As List(Of ClassTerminalLoginInfo) = terminalManager.GetTerminalList
            If Not tiList Is Nothing Then
                For Each ti In tiList
                    ' Test mode ignores listenTid and sends to every connected member.
                    If isSingleTest Then
                        If ti.ITcp.Connected Then
                            ti.ITcp.Send(voiceData)
                            If writeLog Then
                                My.Application.Log.WriteEntry(String.Format("SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                            End If
                        Else
                            If writeLog Then
                                My.Application.Log.WriteEntry(String.Format("未连接SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                            End If
                        End If

                    ElseIf ti.terminalID = listenTid And listenTid <> srcTid Then ''''仅发送给某个人，不能发送给自己
                        If ti.ITcp.Connected Then
                            ti.ITcp.Send(voiceData)
                            If writeLog Then
                                My.Application.Log.WriteEntry(String.Format("SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                            End If
                        Else
                            If writeLog Then
                                My.Application.Log.WriteEntry(String.Format("未连接SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                            End If
                        End If
                    Else
                        ' Every member that is not the listener ends up here, as do all members
                        ' when listenTid equals srcTid. Nothing is sent to them.
                        If writeLog Then
                            My.Application.Log.WriteEntry(String.Format("srcTid=listenTid,SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                        End If
                    End If
                Next
            Else
                If writeLog Then
                    My.Application.Log.WriteEntry(String.Format("tiList is nothing ,SendVoiceForListen:listenTid:{0}, isSingleTest:{1}, srcTid:{2},data:{3}", listenTid, isSingleTest, srcTid, BitConverter.ToString(voiceData)))
                End If
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceChannel_sendVoice")
        End Try
    End Sub

#Region "终端列表管理"
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the tick takes this object's
    ''' lock before it changes speaking state.
    ''' </summary>
    <NonSerialized()> Private WithEvents chkIsSpeakingTimer As New System.Timers.Timer ''''' 判断是否在 讲话或者结束讲话的时间，如果某个状态超过n秒，则后台主动结束这个状态
    ''' <summary>
    ''' Start of the current session. ReqSpeaking and ForceSpeak reset it, and it is passed as
    ''' startTime in SpeakOverEvent.
    ''' </summary>
    Private speakBeginTimeValue As DateTime = Now ''''' 开始讲话时间
    ''''跟踪语音记录本地化的时候需要这个 需要保存，暂时不对远程数据库
    Public Property SpeakBeginTime As DateTime
        Get
            Return Me.speakBeginTimeValue
        End Get
        Set(ByVal value As DateTime)
            Me.speakBeginTimeValue = value
        End Set
    End Property
    ''' <summary>
    ''' The channel's membership. Every send method walks its GetTerminalList, AddTerminal and the
    ''' Remove methods change it, and the channel 9 limit reads its count.
    ''' </summary>
    Private WithEvents terminalManager As New ClassTerminalLoginInfoManager(10000, 3) '''''终端列表
    '''' 如果都在一条通道这样当然方便管理， 但是真是这样的，就个通道如果加入一个车的话，需要将所有通道都去调用
    '''' 然后通道的工作好像和车做的任务不一样，如果加到每个通道是需要加到所有通道的所有车的 - 内存浪费吧，这样好像是最 偷懒的做法
    '''' 当然将每个通道类，拆分出来对应的部分放到营运主动上，最终才会有最好的解决方案，但是需要大面积修改。 暂时确定这样的思路
#End Region


    ''''是否在强插
    Public ReadOnly Property IsForceSpeak As Boolean
        Get
            ' True from a successful ForceSpeak until EndForceSpeak or a timeout. While it is
            ' true, ReqSpeaking refuses, and SendVoice accepts packets only from ForceMan.
            Return Me.isForceSpeakValue
        End Get
    End Property


#Region "语音通道"
    ''' <summary>
    ''' Starts with one element, but the constructor empties it. SendVoice appends to it, and each
    ''' new session clears it. It is passed whole to SpeakOverEvent, and ending a session does not
    ''' clear it.
    ''' </summary>
    Private speakData(0) As Byte ''保存语音数据
    Private isSpeakingValue As Boolean = False ''''是否在讲话
    Private isForceSpeakValue As Boolean ''''是否在强插


    Private channelIDValue As Byte
    Private isWriteLogValue As Boolean
    ''' <summary>
    ''' Time of the last accepted packet or of the session start. The timer compares it with now to
    ''' detect silence.
    ''' </summary>
    Private lastSpeakingDateValue As DateTime = Nothing


    Private speakingTerminalValue As String
    ''' <summary>
    ''' ChannelID is set before AddTerminal because the channel 9 limit reads it. The creating
    ''' terminal becomes the first member. The timer is not started until a session opens.
    ''' </summary>
    Public Sub New(ByVal channelId As Byte, ByVal tid As String, ByVal itcp As TITCP, ByVal isWriteLog As Boolean)
        Me.ChannelID = channelId
        AddTerminal(tid, itcp)
        With Me
            .isSpeakingValue = False
            .lastSpeakingDateValue = Now
            .speakingTerminalValue = String.Empty
        End With
        ' An upper bound of -1 gives a zero-length array, so the first append starts at index 0.
        ReDim Preserve speakData(-1) ''不能写1
        Me.SpeakBeginTime = Now ''''初始化赋值，准备更新
        Me.isWriteLog = isWriteLog
    End Sub
    Private forceManValue As String ''''强插人
    ''''强插都是指定某个人
    Public Function ForceSpeak(ByVal forceSpeakTid As String, ByVal emptyData As Byte(), ByVal writeFile As Boolean, ByVal targetTerminal As String) As EnumVoiceCmdResult
        Try
            SyncLock Me
            ' Only one forced interruption at a time. The current speaker is cut off only when
            ' targetTerminal is in this channel's list. The cut speaker gets no SpeakOverEvent,
            ' and speakData is cleared.
            If Me.IsForceSpeak Then
                Return EnumVoiceCmdResult.失败_当前有人在强插
            Else
                If Me.IsSpeaking Then
                    ''''强插人的话可以把, 谁在话筒被强插人强制终止
                    ''''强制断开
                    ''''accitp这个是已经某个APP登陆的tcp的地址
                    Dim ti As ClassTerminalLoginInfo
                    ' The loop compares with targetTerminal, not SpeakingTerminal. If
                    ' targetTerminal is not a member, the normal session stays set alongside the
                    ' forced one.
                    For Each ti In Me.terminalManager.GetTerminalList
                        If ti.terminalID = targetTerminal Then
                            ModuleFunction.SendAckCmd(EnumVoiceCmd.强制断开, EnumVoiceCmdResult.成功, emptyData, ti.ITcp, writeFile, targetTerminal)
                            Me.isSpeakingValue = False
                            Me.speakingTerminalValue = ""
                        End If
                    Next
                End If
                ' Speech buffered by a cut-off session is discarded here, not delivered.
                forceManValue = forceSpeakTid
                ReDim Preserve speakData(-1) ''不能写1 每次开始讲话清空语音
                Me.isForceSpeakValue = True
                Me.SpeakBeginTime = Now
                '''' 这样是为了下一步判断超时
                Me.lastSpeakingDateValue = Now
                ' The timer ticks every second. Interval and Start are applied again at each
                ' session start.
                With Me.chkIsSpeakingTimer
                    .Interval = 1000
                    .Start()
                End With


                Return EnumVoiceCmdResult.成功
            End If
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ForceSpeak")
        End Try
        ' Reached only after an exception, since both branches inside the lock return.
        Return EnumVoiceCmdResult.失败
    End Function


    ''''自己不停的发，其他人不停的发，然后你自己可能听不到
    ''''强插都是指定某个人
    Public Function EndForceSpeak(ByVal forceSpeakTid As String) As EnumVoiceCmdResult
        ' Ends a forced session only for the current ForceMan. It raises SpeakOverEvent with the
        ' buffered speech, then RemoveTimeOutForceSpeaker, then clears the force state.
        Try
            SyncLock Me
            ''''强插过程中，有可能会中途结束的，这个时候需要发送讲话结束

            If Not Me.IsForceSpeak Then
                Return EnumVoiceCmdResult.失败_您未在通话无法结束
            End If
            ' After this check and the one above, the condition on the next If always holds.
            If Me.ForceMan <> forceSpeakTid Then
                Return EnumVoiceCmdResult.失败_您未在通话无法结束 ''''存在业务逻辑上的错误,否则这种情况不应该存在，而且不应该抛到这里
            End If
            If Me.ForceMan = forceSpeakTid Then
                ' Both events are raised while the lock is held, on the caller's thread. Handlers
                ' receive the live speakData array.
                RaiseEvent SpeakOverEvent(Me, Me.ForceMan, Me.ChannelID, Me.SpeakBeginTime, Now, Me.speakData)
                RaiseEvent RemoveTimeOutForceSpeaker(Me, forceSpeakTid, Me.ChannelID)

                ' The timer is left running. Its ticks do nothing while neither IsSpeaking nor
                ' IsForceSpeak is set.
                isForceSpeakValue = False
                Me.forceManValue = ""
                Return EnumVoiceCmdResult.成功
            End If
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "EndForceSpeak")
        End Try
        Return EnumVoiceCmdResult.失败
    End Function
    Public ReadOnly Property ForceMan() As String
        Get
            Return Me.forceManValue
        End Get
    End Property
    ''' <summary>
    ''' Public and settable. The channel 9 rules in AddTerminal and ReqSpeaking and the 255 checks
    ''' in the send methods all read it.
    ''' </summary>
    Public Property ChannelID() As Byte
        Get
            Return Me.channelIDValue
        End Get
        Set(ByVal value As Byte)
            Me.channelIDValue = value
        End Set
    End Property
    ''' <summary>
    ''' A channel-level switch, separate from the writeLog argument the send methods take.
    ''' </summary>
    Public Property isWriteLog() As Boolean
        Get
            Return Me.isWriteLogValue
        End Get
        Set(ByVal value As Boolean)
            Me.isWriteLogValue = value
        End Set
    End Property
#End Region

#Region "讲话人管理"
    Public Function IsContainsTerminal(ByVal tid As String) As ClassTerminalLoginInfo
        Return Me.terminalManager.IsContainsTerminal(tid)
    End Function
    Public Function RemoveTerminal(ByVal tid As String) As EnumVoiceCmdResult
        ' Returns 成功 unconditionally; the result does not show whether the id was present.
        terminalManager.RemoveTerminal(tid)
        Return EnumVoiceCmdResult.成功
    End Function
    Public Function RemoveAndDisconnectTerminal(ByVal tid As String) As EnumVoiceCmdResult
        terminalManager.RemoveAndDisconnectTerminal(tid)
        Return EnumVoiceCmdResult.成功
    End Function
    ''''一个通道要放到剩下的人都可以监听并远程同对讲
    Public Function AddTerminal(ByVal tid As String, ByVal itcp As TITCP) As Integer
        ' On channel 9, with 5 members present the add goes through, and with 6 present it returns
        ' -1. Other channels have no limit here.
        If Me.ChannelID = 9 And Me.terminalManager.GetTerminalCount > 5 Then
            Return -1
        End If
        ' Every member is registered with the same fixed GPS state, login mode and "0". The method
        ' returns 0 on success.
        terminalManager.UpDateVehicle(tid, itcp, EnumIsValideGps.有定位, EnumTerminalLoginMode.普通通知, "0")
        Return 0
    End Function
    ''''判断自己是否在讲话
    Public ReadOnly Property IsSpeaking() As Boolean
        Get
            Return Me.isSpeakingValue
        End Get
    End Property
    ''''申请讲话
    Public Function ReqSpeaking(ByVal terminal As String) As EnumVoiceCmdResult
        ' Grants the channel to terminal when it is idle. Refuses during a forced interruption,
        ' when the caller already holds the channel, or when someone else holds it, except on
        ' channel 9.
        SyncLock Me


        If IsForceSpeak Then
            ''''如果现在有人在强插 那么自己的讲话请求不通过，否则如果不停的请求讲话-则掉线线程会发现不能正常结束


            Return EnumVoiceCmdResult.失败_当前有人在强插
        End If
        If IsSpeaking Then
            If Me.SpeakingTerminal <> terminal Then
                ' On channel 9 with at most 5 members, a second terminal takes over. For example,
                ' with 4 members, A speaking and B requesting, B is granted. With 7 members, B
                ' gets 失败_通道被占用.
                If Me.ChannelID = 9 And Me.terminalManager.GetTerminalCount <= 5 Then
                    If Me.isWriteLog Then
                        My.Application.Log.WriteEntry(terminal & " 9频道申请通话，被允许")
                    End If
                    speakingTerminalValue = terminal
                    Me.isSpeakingValue = True
                    ' The pre-empted speaker gets no SpeakOverEvent, and its buffered speech is
                    ' discarded.
                    ReDim Preserve speakData(-1) ''不能写1 每次开始讲话清空语音
                    Me.SpeakBeginTime = Now ''''初始化赋值，准备更新
                    ''''这样是为了下一步判断超时
                    Me.lastSpeakingDateValue = Now
                    With Me.chkIsSpeakingTimer
                        .Interval = 1000
                        .Start()
                    End With

                    Return EnumVoiceCmdResult.成功
                Else
                    Return EnumVoiceCmdResult.失败_通道被占用
                End If

            Else
                Return EnumVoiceCmdResult.失败_您已在通话中
            End If

        Else

            ' An idle channel is granted straight away, resetting the buffer and timestamps and
            ' starting the timeout timer.
            speakingTerminalValue = terminal
            Me.isSpeakingValue = True
            ReDim Preserve speakData(-1) ''不能写1 每次开始讲话清空语音
            Me.SpeakBeginTime = Now ''''初始化赋值，准备更新
            ''''这样是为了下一步判断超时
            Me.lastSpeakingDateValue = Now
            With Me.chkIsSpeakingTimer
                .Interval = 1000
                .Start()
            End With

            If Me.isWriteLog Then
                My.Application.Log.WriteEntry(terminal & " 申请通话，被允许")
            End If
            Return EnumVoiceCmdResult.成功
        End If
        End SyncLock

    End Function
    ''''结束讲话
    Public Function EndSpeaking(ByVal terminal As String) As EnumVoiceCmdResult
        ' Only the current speaker can end the session. SpeakOverEvent carries its buffered speech
        ' and start time, and state is cleared after the event returns.
        SyncLock Me
        If Me.IsSpeaking Then
            ''''如果自己在讲话 那么需要结束
            If Me.SpeakingTerminal = terminal Then
                RaiseEvent SpeakOverEvent(Me, terminal, Me.ChannelID, Me.SpeakBeginTime, Now, Me.speakData)
                Me.isSpeakingValue = False
                Me.speakingTerminalValue = ""
                Return EnumVoiceCmdResult.成功
            Else
                Return EnumVoiceCmdResult.失败_别人在占用通道您无法结束
            End If
        Else
            Return EnumVoiceCmdResult.失败_您未在通话无法结束
        End If
        End SyncLock
    End Function
    ''''停止讲话时 抛出 把speakdata内存的语音数据发送入库处理
    Public Event SpeakOverEvent(ByVal o As Object, ByVal tid As String, ByVal channelId As Byte, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal data As Byte())
    ''''途中中断的结束讲话 没有发送结束的也通用结束
    Public ReadOnly Property LastSpeakingDate() As DateTime
        Get
            ' Refreshed at each session start and by each accepted SendVoice packet.
            Return Me.lastSpeakingDateValue
        End Get
    End Property
    ''''讲话人
    Public ReadOnly Property SpeakingTerminal() As String
        Get
            Return Me.speakingTerminalValue
        End Get
    End Property
    Public Overrides Function ToString() As String
        With Me
            ' A diagnostic summary of the channel state, ending with the member ids from
            ' GetTerminalListStr.
            Return String.Format("ChannelID:{0}, ForceMan:{1}, IsForceSpeak:{2}, IsSpeaking:{3}, LastSpeakingDate:{4}, SpeakBeginTime:{5}, SpeakBeginTime:{6}, SpeakingTerminal:{7}, terminalManagerCount:{8},tidList:{9}", _
                                 .ChannelID, .ForceMan, .IsForceSpeak, .IsSpeaking, .LastSpeakingDate, .SpeakBeginTime, .SpeakBeginTime, .SpeakingTerminal, .terminalManager.GetTerminalCount, .GetTerminalListStr)
        End With
    End Function
    ''' <summary>
    ''' Joins member ids with a leading space each: A and B give " A B". An empty list, or an
    ''' exception, gives "".
    ''' </summary>
    Public Function GetTerminalListStr() As String
        Try
            Dim sb As New System.Text.StringBuilder
            For Each ti In terminalManager.GetTerminalList
                sb.AppendFormat(" {0}", ti.terminalID)
            Next
            Return sb.ToString
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalListStr")
        End Try
        Return ""
    End Function
    ''''判断是否在讲话的定时器
    Private Sub chkIsSpeakingTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles chkIsSpeakingTimer.Elapsed
        Try
            ' Shares the lock with the request, end and append paths, so a timeout cannot
            ' interleave with them.
            SyncLock Me
            If Me.IsSpeaking Then
                ' With ticks every second, a session ends at the first tick more than three whole
                ' seconds after the last packet. For example, a last packet at 12:00:00 and a tick
                ' at 12:00:05 give 5 > 3.
                Dim l As Integer = DateDiff(DateInterval.Second, Me.lastSpeakingDateValue, Now)
                If l > 3 Then
                    '3秒
                    RaiseEvent SpeakOverEvent(Me, Me.SpeakingTerminal, Me.ChannelID, Me.SpeakBeginTime, Now, Me.speakData)
                    isSpeakingValue = False
                    Me.speakingTerminalValue = ""
                End If
                ''''如果超时的话 那么就结束通话
            End If
            ' The forced check is independent of the normal one, so both sessions can end on the
            ' same tick.
            If Me.IsForceSpeak Then
                Dim l As Integer = DateDiff(DateInterval.Second, Me.lastSpeakingDateValue, Now)
                If l > 3 Then
                    '3秒
                    RaiseEvent SpeakOverEvent(Me, Me.ForceMan, Me.ChannelID, Me.SpeakBeginTime, Now, Me.speakData)
                    ' Raised after SpeakOverEvent, as in EndForceSpeak, so handlers see the speech
                    ' before the removal notice.
                    RaiseEvent RemoveTimeOutForceSpeaker(Me, Me.ForceMan, Me.ChannelID)

                    isForceSpeakValue = False
                    Me.forceManValue = ""
                End If
                ''''如果超时的话 那么就结束通话
            End If
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "chkIsSpeakingTimer_Tick")
        End Try
    End Sub
    ''' <summary>
    ''' Raised both on an explicit EndForceSpeak and on a forced-session timeout, with the ending
    ''' ForceMan and this channel's id.
    ''' </summary>
    Public Event RemoveTimeOutForceSpeaker(ByVal o As Object, ByVal forceMan As String, ByVal reportChanel As Byte)

#End Region
End Class
End Namespace
