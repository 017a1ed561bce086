Imports System.Text

Namespace Voice
    ''' <summary>
    ''' 一个企业（用户）的调度语音：通道、终端位置、叫车、排队、司机抢单时间、分区
    ''' </summary>
    Public Class ClassTaxiVoiceUserID
        ''' <summary>
        ''' The company/user this object serves. It is also sent as the companyID in
        ''' TaxiCallVoiceRcvEnd and used to look up company info and zones.
        ''' </summary>
        Public Property UserId As String = ""
        Private isWriteLog As Boolean
        Private dbStr As String = ""
        ''' <summary>
        ''' The last issued call index. AddCallVoice keeps it within 1..65530 by wrapping.
        ''' </summary>
        Private callIndex As UInt16 = 0
        ''' <summary>
        ''' Maps a channel id byte to its ClassTaxiVoiceChannel. Entries are created by
        ''' ChannelUpdate and never removed in this class.
        ''' </summary>
        Private channelHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps a terminal id to the boxed Byte channel id it last joined. It is read back with
        ''' CByte.
        ''' </summary>
        Private terminalChannelHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps a terminal id to its latest position object, which is updated in place by
        ''' ChannelUpdate.
        ''' </summary>
        Private positionHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps a call index, boxed as UInt16, to its call. Lookups must pass a UInt16 key, because
        ''' an Integer key of the same value does not match.
        ''' </summary>
        Private callHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps the string "callIndex,tid" to the last voice chunk position sent to that terminal
        ''' for that call.
        ''' </summary>
        Private callSendPosHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Marks a call index as timed out, which stops IsCallPending from counting it.
        ''' </summary>
        Private callOverHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps a listener's terminal id to a two-byte array: the target channel, then the
        ''' listener's own channel.
        ''' </summary>
        Private listenHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Maps a terminal id to the channel it is force-speaking in.
        ''' </summary>
        Private forceSpeakHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Holds the argument arrays of calls waiting for BatchFirstVoice. Access is guarded by
        ''' locking the queue object itself.
        ''' </summary>
        Private callQueue As New Queue(Of Object())
        ''' <summary>
        ''' Maps a terminal id to the time of its last won grab. It is locked on the dictionary
        ''' object, and SetdriverAckRecordHash can replace it.
        ''' </summary>
        Private driverAckRecordHash As New SortedDictionary(Of String, DateTime)
        Private zonesTerminalsManager As New ClassZonesTerminalsManager
        Private voiceSendCache As ClassTaxiVoiceSendCache
        ''' <summary>
        ''' Makes the check-and-set of a call's acked state atomic, so only one driver can win it.
        ''' </summary>
        Private ReadOnly ackLock As New Object

        Public Event userCallAckEvent(ByVal o As Object, ByVal callDate As DateTime, ByVal callIndex As UInt16, ByVal callPhoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal userID As String, ByVal acked As EnumTaxiCallAckResult, ByVal callData As Byte())
        Public Event speakOverEvent(ByVal o As Object, ByVal tid As String, ByVal channelId As Byte, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal data As Byte(), ByVal userID As String)
        Public Event TaxiCallVoiceRcvEnd(ByVal o As Object, ByVal phoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal result As EnumVoiceCmdResult, _
                       ByVal callId As UInt16, ByVal companyID As String, ByVal callData As Byte(), ByVal dbSn As Integer)
        Public Event SendQiangDanSuccessAckToDriverVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle)
        Public Event SendQiangDanSuccessAckToDriverNoneVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle)
        Public Event SendQiangDanFailAckToDriverVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle, ByVal ackVno As String, ByVal ackTid As String)
        Public Event SendQiangDanFailAckToDriverNoneVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle, ByVal ackVno As String, ByVal ackTid As String)

        ''' <summary>
        ''' This constructor leaves dbStr empty and stores no position for the terminal.
        ''' </summary>
        Public Sub New(ByVal userID As String, ByVal tid As String, ByVal channelId As Byte, ByVal itcp As TITCP, ByVal isWriteLog As Boolean)
            Me.UserId = userID
            Me.isWriteLog = isWriteLog
            ChannelUpdate(tid, channelId, itcp, isWriteLog)
        End Sub

        Public Sub New(ByVal userID As String, ByVal tid As String, ByVal channelId As Byte, ByVal itcp As TITCP, ByVal isWriteLog As Boolean, _
                       ByVal lng As Double, ByVal lat As Double, ByVal isValide As EnumIsValideGps, ByVal accState As EnumIsPowerOn, _
                       ByVal loadOnState As EnumLoadOnState, ByVal dbStr As String)
            Me.UserId = userID
            Me.isWriteLog = isWriteLog
            Me.dbStr = dbStr
            ChannelUpdate(tid, channelId, itcp, isWriteLog, lng, lat, isValide, accState, loadOnState)
        End Sub

#Region "通道"
        ''' <summary>
        ''' Under the channelHash lock, the first terminal on a channel id creates the channel and
        ''' hooks its events. The lock prevents two concurrent joins from creating two channels for
        ''' one id. Later terminals join through AddTerminal, where -1 means the channel is occupied
        ''' and the terminal's channel mapping is left unchanged. An exception gives 失败_服务端出错.
        ''' </summary>
        Public Function ChannelUpdate(ByVal tid As String, ByVal channelId As Byte, ByVal itcp As TITCP, ByVal isWriteLog As Boolean) As EnumVoiceCmdResult
            Try
                SyncLock channelHash.SyncRoot
                    Dim vc As ClassTaxiVoiceChannel = channelHash.Item(channelId)
                    If vc Is Nothing Then
                        vc = New ClassTaxiVoiceChannel(channelId, tid, itcp, isWriteLog)
                        AddHandler vc.SpeakOverEvent, AddressOf Channel_SpeakOver
                        AddHandler vc.RemoveTimeOutForceSpeaker, AddressOf Channel_RemoveTimeOutForceSpeaker
                        channelHash.Item(channelId) = vc
                    ElseIf vc.AddTerminal(tid, itcp) = -1 Then
                        Return EnumVoiceCmdResult.失败_通道被占用
                    End If
                    ' Overwrites any earlier channel recorded for this terminal.
                    terminalChannelHash.Item(tid) = channelId
                End SyncLock
                Return EnumVoiceCmdResult.成功
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_ChannelUpdate")
            End Try
            Return EnumVoiceCmdResult.失败_服务端出错
        End Function

        ''' <summary>
        ''' Joins the channel first and returns that result. The position is still recorded even
        ''' when the join failed.
        ''' </summary>
        Public Function ChannelUpdate(ByVal tid As String, ByVal channelId As Byte, ByVal itcp As TITCP, ByVal isWriteLog As Boolean, _
                                      ByVal lng As Double, ByVal lat As Double, ByVal isValide As EnumIsValideGps, ByVal accState As EnumIsPowerOn, _
                                      ByVal loadOnState As EnumLoadOnState) As EnumVoiceCmdResult
            Dim result As EnumVoiceCmdResult = ChannelUpdate(tid, channelId, itcp, isWriteLog)
            Try
                ' An existing position object is reused and changed in place, so anyone already
                ' holding it sees the new values.
                Dim sm As ClassSendMsg = positionHash.Item(tid)
                If sm Is Nothing Then
                    sm = New ClassSendMsg With {.MyTerminalID = tid}
                End If
                With sm
                    .MyRecLongtitude = lng
                    .MyRecLatitude = lat
                    .IsValideGpsInfo = isValide
                    .IsPowerOn = accState
                    .IsLoadOn = loadOnState
                    .MyRecDate = Now
                    .SystemTime = Now
                End With
                positionHash.Item(tid) = sm
                ' Zone judgement gets a separate object that carries only the id and the
                ' coordinates.
                zonesTerminalsManager.BatchZoneJudge(New ClassSendMsg With {.MyTerminalID = tid, .MyRecLongtitude = lng, .MyRecLatitude = lat})
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_ChannelUpdatePosition")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Removes the terminal from the channel. The terminal's mapping is dropped only if it
        ''' still points at this channel, so a terminal that has already moved to another channel
        ''' keeps its newer mapping.
        ''' </summary>
        Public Function ChannelDelete(ByVal tid As String, ByVal channelId As Byte) As EnumVoiceCmdResult
            Dim vc As ClassTaxiVoiceChannel = channelHash.Item(channelId)
            If vc Is Nothing Then
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            vc.RemoveTerminal(tid)
            If terminalChannelHash.Item(tid) IsNot Nothing AndAlso CByte(terminalChannelHash.Item(tid)) = channelId Then
                terminalChannelHash.Remove(tid)
            End If
            Return EnumVoiceCmdResult.成功
        End Function

        ''' <summary>
        ''' Whether the terminal may take the floor is decided entirely by the channel. A missing
        ''' channel gives 失败_通道不存在.
        ''' </summary>
        Public Function ReqSpeak(ByVal tid As String, ByVal channelID As Byte, ByVal itcp As TITCP) As EnumVoiceCmdResult
            Dim vc As ClassTaxiVoiceChannel = channelHash.Item(channelID)
            If vc Is Nothing Then
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            Return vc.ReqSpeaking(tid)
        End Function

        Public Function EndSpeak(ByVal tid As String, ByVal channelID As Byte, ByVal itcp As TITCP, ByVal writeFile As Boolean) As EnumVoiceCmdResult
            Dim vc As ClassTaxiVoiceChannel = channelHash.Item(channelID)
            If vc Is Nothing Then
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            Return vc.EndSpeaking(tid)
        End Function

        ''' <summary>
        ''' Both the target channel and a channel for the listener must exist. For example, a
        ''' terminal in channel 2 listening to channel 5 stores {5, 2}, and SendVoice then relays
        ''' channel 5's speaker through channel 2's object. A second request from the same terminal
        ''' replaces the first.
        ''' </summary>
        Public Function ReqListen(ByVal targetChannel As Byte, ByVal tid As String, ByVal itcp As TITCP, ByVal writeFile As Boolean, ByVal emptyData As Byte()) As EnumVoiceCmdResult
            If channelHash.Item(targetChannel) Is Nothing OrElse terminalChannelHash.Item(tid) Is Nothing Then
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            listenHash.Item(tid) = New Byte() {targetChannel, CByte(terminalChannelHash.Item(tid))}
            Return EnumVoiceCmdResult.成功
        End Function

        ''' <summary>
        ''' Fails only when the terminal has no listen entry. channelID is not compared with the
        ''' stored channel.
        ''' </summary>
        Public Function ReqEndListen(ByVal tid As String, ByVal writeFile As Boolean, ByVal channelID As Byte) As EnumVoiceCmdResult
            If listenHash.Item(tid) Is Nothing Then
                Return EnumVoiceCmdResult.失败
            End If
            listenHash.Remove(tid)
            Return EnumVoiceCmdResult.成功
        End Function

        ''' <summary>
        ''' Passes the channel's current speaker to ForceSpeak. The forced channel is recorded only
        ''' on success, and SendVoice uses that record to route this terminal's voice.
        ''' </summary>
        Public Function ReqForceSpeak(ByVal targetChannel As Byte, ByVal tid As String, ByVal itcp As TITCP, ByVal writeFile As Boolean, ByVal emptyData As Byte()) As EnumVoiceCmdResult
            Dim vc As ClassTaxiVoiceChannel = channelHash.Item(targetChannel)
            If vc Is Nothing Then
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            Dim result As EnumVoiceCmdResult = vc.ForceSpeak(tid, emptyData, writeFile, vc.SpeakingTerminal)
            If result = EnumVoiceCmdResult.成功 Then
                forceSpeakHash.Item(tid) = targetChannel
            End If
            Return result
        End Function

        ''' <summary>
        ''' Looks up the channel recorded by ReqForceSpeak rather than the channelID argument. If
        ''' that channel no longer exists, the stale record is dropped.
        ''' </summary>
        Public Function ReqEndForceSpeak(ByVal tid As String, ByVal writeFile As Boolean, ByVal channelID As Byte) As EnumVoiceCmdResult
            If forceSpeakHash.Item(tid) Is Nothing Then
                Return EnumVoiceCmdResult.失败_您未在通话无法结束
            End If
            Dim vc As ClassTaxiVoiceChannel = channelHash.Item(CByte(forceSpeakHash.Item(tid)))
            If vc Is Nothing Then
                forceSpeakHash.Remove(tid)
                Return EnumVoiceCmdResult.失败_通道不存在
            End If
            Return vc.EndForceSpeak(tid)
        End Function

        ''' <summary>
        ''' A force-speak channel recorded for the sender takes precedence over channelID. If no
        ''' channel is found, the data is dropped silently.
        ''' </summary>
        Public Sub SendVoice(ByVal tid As String, ByVal channelID As Byte, ByVal sendData As Byte(), ByVal isSingleTest As Boolean, ByVal writeFile As Boolean, ByVal data As Byte())
            Try
                Dim vc As ClassTaxiVoiceChannel = Nothing
                If forceSpeakHash.Item(tid) IsNot Nothing Then
                    vc = channelHash.Item(CByte(forceSpeakHash.Item(tid)))
                End If
                If vc Is Nothing Then
                    vc = channelHash.Item(channelID)
                End If
                If vc Is Nothing Then Return
                vc.SendVoice(sendData, tid, isSingleTest, writeFile, data, "", channelID, vc.ChannelID)
                ' Voice is relayed to listeners only from the terminal holding the floor: the
                ' forcing terminal in force mode, otherwise the current speaker.
                If (vc.IsForceSpeak AndAlso vc.ForceMan = tid) OrElse (Not vc.IsForceSpeak AndAlso vc.IsSpeaking AndAlso vc.SpeakingTerminal = tid) Then
                    ' Iterates over a clone, so ReqListen or ReqEndListen running at the same time
                    ' cannot break the enumeration.
                    For Each item As DictionaryEntry In CType(listenHash.Clone, Hashtable)
                        Dim listen As Byte() = item.Value
                        If listen(0) = vc.ChannelID Then
                            Dim ownVc As ClassTaxiVoiceChannel = channelHash.Item(listen(1))
                            If ownVc IsNot Nothing Then
                                ' item.Key is the listener's terminal id. The voice goes out
                                ' through the listener's own channel object.
                                ownVc.SendVoiceForListen(sendData, item.Key, isSingleTest, writeFile, tid)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_SendVoice")
            End Try
        End Sub

        ''' <summary>
        ''' channelID -1 means all channels. It is an Integer so that -1 can never clash with a real
        ''' Byte channel id.
        ''' </summary>
        Public Sub SendVoiceMsgToAll(ByVal tid As String, ByVal itcp As TITCP, ByVal isSingleTest As Boolean, ByVal writeFile As Boolean, ByVal data As Byte(), _
                                     ByVal cmd As EnumVoiceCmd, ByVal rst As EnumVoiceCmdResult, Optional ByVal channelID As Integer = -1)
            Try
                For Each vc As ClassTaxiVoiceChannel In GetChannels()
                    If channelID = -1 OrElse vc.ChannelID = channelID Then
                        vc.SendVoiceMsgToAll(data, itcp, isSingleTest, writeFile, data, cmd, rst)
                    End If
                Next
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_SendVoiceMsgToAll")
            End Try
        End Sub

        ''' <summary>
        ''' Appends the outcome to sb for the caller's log. If an exception occurs, nothing is
        ''' appended and the error is only logged.
        ''' </summary>
        Public Sub SendVoiceMsgToSingle(ByVal dstTid As String, ByVal data As Byte(), ByVal isSingleTest As Boolean, ByVal writeLog As Boolean, _
                                        ByVal cmd As EnumVoiceCmd, ByVal rst As EnumVoiceCmdResult, ByVal sb As StringBuilder)
            Try
                If terminalChannelHash.Item(dstTid) Is Nothing Then
                    sb.Append(",终端不在线")
                    Return
                End If
                ' The terminal must be mapped to a channel and also present in that channel's
                ' terminal list. The list entry supplies the connection used for sending.
                Dim vc As ClassTaxiVoiceChannel = channelHash.Item(CByte(terminalChannelHash.Item(dstTid)))
                Dim ti As ClassTerminalLoginInfo = Nothing
                If vc IsNot Nothing Then ti = vc.IsContainsTerminal(dstTid)
                If ti Is Nothing Then
                    sb.Append(",终端不在通道内")
                    Return
                End If
                vc.SendVoiceMsgToSingle(data, UserId, isSingleTest, writeLog, data, cmd, rst, ti.ITcp, dstTid, 0)
                sb.Append(",已发送")
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_SendVoiceMsgToSingle")
            End Try
        End Sub

        ''' <summary>
        ''' Takes a snapshot under the lock, so callers can loop over it while channels are being
        ''' added.
        ''' </summary>
        Private Function GetChannels() As List(Of ClassTaxiVoiceChannel)
            SyncLock channelHash.SyncRoot
                Return channelHash.Values.Cast(Of ClassTaxiVoiceChannel).ToList
            End SyncLock
        End Function

        Private Sub Channel_SpeakOver(ByVal o As Object, ByVal tid As String, ByVal channelId As Byte, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal data As Byte())
            RaiseEvent speakOverEvent(o, tid, channelId, startTime, endTime, data, UserId)
        End Sub

        ''' <summary>
        ''' When a channel times out its forced speaker, the record is cleared, so SendVoice routes
        ''' that terminal through its normal channel again.
        ''' </summary>
        Private Sub Channel_RemoveTimeOutForceSpeaker(ByVal o As Object, ByVal forceMan As String, ByVal reportChanel As Byte)
            forceSpeakHash.Remove(forceMan)
        End Sub

        Public Function GetChannelHashDetails() As String
            Dim sb As New StringBuilder
            For Each vc As ClassTaxiVoiceChannel In GetChannels()
                sb.AppendLine(vc.ToString)
            Next
            Return sb.ToString
        End Function
#End Region

#Region "位置"
        Public Function GetPositionList() As List(Of ClassSendMsg)
            SyncLock positionHash.SyncRoot
                Return positionHash.Values.Cast(Of ClassSendMsg).ToList
            End SyncLock
        End Function

        Public Function GetPosition(ByVal tid As String) As ClassSendMsg
            Return positionHash.Item(tid)
        End Function

        Public Function GetPositionHashCount() As Integer
            Return positionHash.Count
        End Function
#End Region

#Region "叫车"
        ''' <summary>
        ''' CUShort raises OverflowException for a value outside 0..65535.
        ''' </summary>
        Public Sub SetCallIndex(ByVal index As Integer)
            callIndex = CUShort(index)
        End Sub

        Public Function GetCallIndex() As Integer
            Return callIndex
        End Function

        ''' <summary>
        ''' Replaces the live dictionary. The getter below also returns the live object, not a copy,
        ''' so any caller changing it should lock on the dictionary as SetCallVoiceAcked does.
        ''' </summary>
        Public Sub SetdriverAckRecordHash(ByVal dict As SortedDictionary(Of String, DateTime))
            driverAckRecordHash = dict
        End Sub

        Public Function GetdriverAckRecordHash() As SortedDictionary(Of String, DateTime)
            Return driverAckRecordHash
        End Function

        ''' <summary>
        ''' Issues the next call index under the callHash lock. For example, 65529 becomes 65530,
        ''' and the call after that sees 65530 &gt;= 65530, resets to 0 and issues 1. Indices
        ''' therefore run 1..65530.
        ''' </summary>
        Public Function AddCallVoice(ByVal callPhone As String, ByVal callSrc As EnumAccessDeviceType, ByVal channelID As Byte, ByVal userID As String, ByVal pressKey As Integer) As UInt16
            SyncLock callHash.SyncRoot
                If callIndex >= 65530 Then
                    callIndex = 0
                End If
                callIndex += 1
                Dim cvc As New ClassTaxiCallVoiceChannel(userID)
                With cvc
                    .CallIndex = callIndex
                    .callPhoneNum = callPhone
                    .CallSrc = callSrc
                    .Channel = channelID
                    .pressKey = pressKey
                    .callDate = Now
                End With
                AddHandler cvc.userCallAckEvent, AddressOf CallVoice_userCallAck
                ' After wrapping, an older call may still hold this index. It is removed and
                ' disposed before the new call takes its slot. Re-entering the same lock here is
                ' allowed.
                RemoveCallVoice(callIndex)
                callHash.Item(callIndex) = cvc
                Return callIndex
            End SyncLock
        End Function

        ''' <summary>
        ''' Appends one voice chunk in arrival order. BatchFirstVoice sends chunk 0, and
        ''' BatchSendNextVoice sends the rest in order. A missing call or Nothing data returns
        ''' False.
        ''' </summary>
        Public Function AddCallVoice(ByVal callID As UInt16, ByVal voiceData As Byte()) As Boolean
            Dim cvc As ClassTaxiCallVoiceChannel = GetCallVoice(callID)
            If cvc Is Nothing OrElse voiceData Is Nothing Then
                Return False
            End If
            cvc.CallVoiceData.Add(voiceData)
            Return True
        End Function

        Public Function GetCallVoice(ByVal callID As UInt16) As ClassTaxiCallVoiceChannel
            Return callHash.Item(callID)
        End Function

        ''' <summary>
        ''' Also clears the timeout mark, and unhooks the ack event before Dispose so the removed
        ''' call can no longer reach CallVoice_userCallAck.
        ''' </summary>
        Public Sub RemoveCallVoice(ByVal callID As UInt16)
            Dim cvc As ClassTaxiCallVoiceChannel = callHash.Item(callID)
            If cvc IsNot Nothing Then
                callHash.Remove(callID)
                callOverHash.Remove(callID)
                RemoveHandler cvc.userCallAckEvent, AddressOf CallVoice_userCallAck
                cvc.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' A call counts as pending once sending has begun, until a driver accepts it or it times
        ''' out.
        ''' </summary>
        Private Function IsCallPending(ByVal cvc As ClassTaxiCallVoiceChannel) As Boolean
            Return cvc.isBeginSend AndAlso Not cvc.IsAcked AndAlso Not callOverHash.ContainsKey(cvc.CallIndex)
        End Function

        ''' <summary>
        ''' Passing -1 checks every call, because issued indices are 1..65530.
        ''' </summary>
        Private Function HasPendingCall(ByVal exceptIndex As Integer) As Boolean
            SyncLock callHash.SyncRoot
                For Each cvc As ClassTaxiCallVoiceChannel In callHash.Values
                    If cvc.CallIndex <> exceptIndex AndAlso IsCallPending(cvc) Then
                        Return True
                    End If
                Next
            End SyncLock
            Return False
        End Function

        ''' <summary>
        ''' Every ack result is forwarded to the outer event. Only the timeout result marks the call
        ''' as over and tries to start the next queued call here.
        ''' </summary>
        Private Sub CallVoice_userCallAck(ByVal o As Object, ByVal callDate As DateTime, ByVal callIndex As UInt16, ByVal callPhoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal userID As String, ByVal acked As EnumTaxiCallAckResult, ByVal callData As Byte())
            RaiseEvent userCallAckEvent(o, callDate, callIndex, callPhoneNum, callSrc, userID, acked, callData)
            If acked = EnumTaxiCallAckResult.超时无应答 Then
                callOverHash.Item(callIndex) = True
                BatchSendQueueOnAck()
            End If
        End Sub

        ''' <summary>
        ''' 叫车上传完毕；有未应答的叫车在下发时排队，返回False
        ''' </summary>
        Public Function BatchEndUpLoadVoice(ByVal writeFile As Boolean, ByVal callID As UInt16, ByVal tid As String, ByVal channelID As Byte, ByVal data As Byte(), _
                                            ByVal isSingleTest As Boolean, ByVal emptyData As Byte(), ByVal itcp As TITCP, ByVal voiceSendCache As ClassTaxiVoiceSendCache, _
                                            ByVal callPhone As String, ByVal callDeviceType As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal dbSn As Integer, _
                                            ByVal lng As Decimal, ByVal lat As Decimal, ByVal taxiCompanyInfoManager As ClassTaxiCompanyInfoManager) As Boolean
            ' Queues the arguments and returns False when another call is still pending. True
            ' means nothing blocks sending, and the queued arguments are left for
            ' BatchSendQueueOnAck.
            Me.voiceSendCache = voiceSendCache
            SyncLock callQueue
                If HasPendingCall(callID) Then
                    ' BatchSendQueueOnAck reads this array by position 0..15, so the order must
                    ' match BatchFirstVoice's parameter list.
                    callQueue.Enqueue(New Object() {writeFile, callID, tid, channelID, data, isSingleTest, emptyData, itcp, voiceSendCache, callPhone, callDeviceType, callChannel, dbSn, lng, lat, taxiCompanyInfoManager})
                    If writeFile Then
                        My.Application.Log.WriteEntry(String.Format("叫车排队,userID:{0},callID:{1},排队数:{2}", UserId, callID, callQueue.Count))
                    End If
                    Return False
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Setting isBeginSend first makes this call count as pending, which blocks later calls. A
        ''' voice call sends chunk 0 to every channel except &amp;HFF. A non-voice call sends data
        ''' to terminals whose channel is not &amp;HFF. IsSendOver is set only if no exception
        ''' occurs.
        ''' </summary>
        Public Sub BatchFirstVoice(ByVal writeFile As Boolean, ByVal callID As UInt16, ByVal tid As String, ByVal channelID As Byte, ByVal data As Byte(), _
                                   ByVal isSingleTest As Boolean, ByVal emptyData As Byte(), ByVal itcp As TITCP, ByVal voiceSendCache As ClassTaxiVoiceSendCache, _
                                   ByVal callPhone As String, ByVal callDeviceType As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal dbSn As Integer, _
                                   ByVal lng As Decimal, ByVal lat As Decimal, ByVal taxiCompanyInfoManager As ClassTaxiCompanyInfoManager)
            Try
                Me.voiceSendCache = voiceSendCache
                Dim cvc As ClassTaxiCallVoiceChannel = GetCallVoice(callID)
                If cvc Is Nothing Then Return
                cvc.isBeginSend = True
                Dim isVoice As Boolean = cvc.CallVoiceData IsNot Nothing AndAlso cvc.CallVoiceData.Count > 0
                ' IIf evaluates both branches, so GetVoiceEntireData runs even when the call has
                ' no voice.
                RaiseEvent TaxiCallVoiceRcvEnd(data, callPhone, callDeviceType, callChannel, EnumVoiceCmdResult.成功, callID, UserId, IIf(isVoice, cvc.GetVoiceEntireData, data), dbSn)
                Dim companyInfo As ClassTaxiCompanyInfo = Nothing
                If taxiCompanyInfoManager IsNot Nothing Then
                    ' The lookup is by UserId and uses the cache only. A company not yet cached is
                    ' passed on as Nothing.
                    companyInfo = taxiCompanyInfoManager.GetCompanyInfoByCompanyIDOnlyCache(UserId)
                End If
                If isVoice Then
                    Dim payload As Byte() = GetCallVoicePayload(cvc, 0, callChannel)
                    For Each vc As ClassTaxiVoiceChannel In GetChannels()
                        If vc.ChannelID <> &HFF Then
                            vc.SendVoiceMsgToAll(payload, tid, isSingleTest, writeFile, data, EnumVoiceCmd.叫车语音下发, EnumVoiceCmdResult.成功, voiceSendCache, Nothing, positionHash, companyInfo, cvc, zonesTerminalsManager, callID)
                        End If
                    Next
                Else
                    Dim sendTidList As New List(Of String)
                    ' Iterates over a clone, so terminals joining or leaving meanwhile cannot
                    ' break the loop.
                    For Each item As DictionaryEntry In CType(terminalChannelHash.Clone, Hashtable)
                        If CByte(item.Value) <> &HFF Then sendTidList.Add(item.Key)
                    Next
                    For Each vc As ClassTaxiVoiceChannel In GetChannels()
                        If vc.ChannelID <> &HFF Then
                            vc.SendVoiceMsgToAll(data, tid, isSingleTest, writeFile, data, EnumVoiceCmd.非语音叫车下发, EnumVoiceCmdResult.成功, voiceSendCache, sendTidList, positionHash, companyInfo, cvc, zonesTerminalsManager, callID)
                        End If
                    Next
                End If
                cvc.IsSendOver = True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_BatchFirstVoice")
            End Try
        End Sub

        ''' <summary>
        ''' Keeps a per-terminal, per-call cursor. With three chunks: the first request finds no key
        ''' and sends chunk 1, the second sends chunk 2, and the third finds 3 not below 3 and
        ''' deletes the key. A further request would start again at chunk 1. Nothing is sent once
        ''' the call is acked.
        ''' </summary>
        Public Sub BatchSendNextVoice(ByVal writeFile As Boolean, ByVal index As UInt16, ByVal tid As String, ByVal channelID As Byte, ByVal data As Byte(), _
                                      ByVal isSingleTest As Boolean, ByVal emptyData As Byte(), ByVal itcp As TITCP, ByVal srcCallChannel As Byte, ByVal callType As Byte)
            Try
                Dim cvc As ClassTaxiCallVoiceChannel = GetCallVoice(index)
                If cvc Is Nothing OrElse cvc.IsAcked OrElse cvc.CallVoiceData Is Nothing Then Return
                Dim key As String = index & "," & tid
                Dim pos As Integer = 1
                If callSendPosHash.Item(key) IsNot Nothing Then
                    pos = CInt(callSendPosHash.Item(key)) + 1
                End If
                If pos < cvc.CallVoiceData.Count Then
                    callSendPosHash.Item(key) = pos
                    Dim sendData As Byte() = ModuleFunction.GetAckCmd(EnumVoiceCmd.叫车语音下发, EnumVoiceCmdResult.成功, GetCallVoicePayload(cvc, pos, srcCallChannel))
                    itcp.Send(sendData)
                    If voiceSendCache IsNot Nothing Then
                        voiceSendCache.Add(sendData, EnumVoiceCmd.叫车语音下发, tid, itcp, index)
                    End If
                Else
                    callSendPosHash.Remove(key)
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_BatchSendNextVoice")
            End Try
        End Sub

        ''' <summary>
        ''' Payload layout is byte 0 the call source, bytes 1-2 the call index via
        ''' ConvertShortToArray, byte 3 the call channel, then the chunk. A 100-byte chunk gives a
        ''' 104-byte payload. A pos past the end throws, and the callers catch it.
        ''' </summary>
        Private Function GetCallVoicePayload(ByVal cvc As ClassTaxiCallVoiceChannel, ByVal pos As Integer, ByVal callChannel As Byte) As Byte()
            Dim chunk As Byte() = cvc.CallVoiceData(pos)
            Dim payload(4 + chunk.Length - 1) As Byte
            payload(0) = CByte(cvc.CallSrc)
            Array.Copy(ConvertShortToArray(cvc.CallIndex), 0, payload, 1, 2)
            payload(3) = callChannel
            Array.Copy(chunk, 0, payload, 4, chunk.Length)
            Return payload
        End Function

        ''' <summary>
        ''' Starts at most one queued call, and only when no call is pending. The dequeue happens
        ''' under the queue lock, but BatchFirstVoice runs after the lock is released.
        ''' </summary>
        Public Sub BatchSendQueueOnAck()
            Dim args As Object() = Nothing
            SyncLock callQueue
                If callQueue.Count = 0 OrElse HasPendingCall(-1) Then Return
                args = callQueue.Dequeue
            End SyncLock
            ' The Object elements are converted back to the parameter types implicitly, which
            ' requires Option Strict Off.
            BatchFirstVoice(args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8), args(9), args(10), args(11), args(12), args(13), args(14), args(15))
        End Sub

        ''' <summary>
        ''' 司机抢单：第一个抢到的成功，之后的失败
        ''' </summary>
        Public Sub SetCallVoiceAcked(ByVal srcIndex As UInt16, ByVal tid As String, ByVal vno As String, ByVal ackObj As Object, ByVal ackKind As Integer, _
                                     ByVal lng As Decimal, ByVal lat As Decimal, ByVal itcp As TITCP, ByVal data As Byte(), ByVal callPhoneNum As String, _
                                     ByVal driverPhoneNum As String, ByVal userID As String, ByVal forceAck As Boolean, ByVal driverName As String)
            ' The first driver, checked under ackLock, wins the call. Every later driver gets a
            ' fail event carrying the winner's vehicle and terminal. ackKind 1 selects the voice
            ' events, and any other value selects the non-voice ones.
            Try
                Dim cvc As ClassTaxiCallVoiceChannel = GetCallVoice(srcIndex)
                If cvc Is Nothing Then Return
                Dim cav As New ClassCallAckVehicle
                With cav
                    .callIndex = srcIndex
                    .itcp = itcp
                    .tid = tid
                    .oriData = data
                    .callPhoneNum = callPhoneNum
                    .vno = vno
                    .driverPhoneNum = driverPhoneNum
                    .driverName = driverName
                    .lng = lng
                    .lat = lat
                End With
                Dim isFirst As Boolean = False
                SyncLock ackLock
                    If Not cvc.IsAcked Then
                        cvc.AckTid = tid
                        cvc.AckVno = vno
                        cvc.AckDate = Now
                        cvc.IsAcked = True
                        isFirst = True
                    End If
                End SyncLock
                If isFirst Then
                    SyncLock driverAckRecordHash
                        ' Only the winning driver's grab time is recorded.
                        driverAckRecordHash.Item(tid) = Now
                    End SyncLock
                    If ackKind = 1 Then
                        RaiseEvent SendQiangDanSuccessAckToDriverVoice(ackObj, cav)
                    Else
                        RaiseEvent SendQiangDanSuccessAckToDriverNoneVoice(ackObj, cav)
                    End If
                Else
                    If ackKind = 1 Then
                        RaiseEvent SendQiangDanFailAckToDriverVoice(ackObj, cav, cvc.AckVno, cvc.AckTid)
                    Else
                        RaiseEvent SendQiangDanFailAckToDriverNoneVoice(ackObj, cav, cvc.AckVno, cvc.AckTid)
                    End If
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiVoiceUserID_SetCallVoiceAcked")
            End Try
        End Sub
#End Region

#Region "拼车、分区"
        ''' <summary>
        ''' Passes the net count. For example, 5 new minus 2 invalid gives 3.
        ''' </summary>
        Public Sub BatchPinCheUpdate(ByVal tid As String, ByVal newCount As Integer, ByVal invalidCount As Integer, ByVal lng As Decimal, ByVal lat As Decimal)
            zonesTerminalsManager.BatchPinCheCount(tid, newCount - invalidCount, lng, lat)
        End Sub

        Public Function BatchPinCheRequest(ByVal tid As String, ByVal lng As Decimal, ByVal lat As Decimal, ByVal requestCmd As EnumTaxiPinCheRequestCmd, ByVal sb As StringBuilder) As EnumTaxiCallAckResult
            Return zonesTerminalsManager.BatchPinCheRequest(tid, requestCmd, lng, lat, sb)
        End Function

        Public Function GetPinCheCount() As Integer
            Return zonesTerminalsManager.GetPinCheCount
        End Function

        ''' <summary>
        ''' Reloads zones for this UserId from the given connection string, not from the stored
        ''' dbStr.
        ''' </summary>
        Public Sub ReinitZonesTerminals(ByVal dbStr As String)
            zonesTerminalsManager.InitZones(dbStr, UserId)
        End Sub
#End Region
    End Class
End Namespace
