Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading
Imports WindowsControlLibrary.GaoDe
Imports WindowsControlLibrary.LcqxtSms
Imports WindowsControlLibrary.ObsetSms
Imports WindowsControlLibrary.ZenriRen

Namespace Voice
    ''' <summary>
    ''' 出租车指挥中心系统调度语音单元
    ''' </summary>
    <Serializable()> _
    Public Class ClassTaxiVoiceManager
        ''' <summary>
        ''' Records each SMS sent after a successful grab. Both success handlers fill a
        ''' ClassZenrirenYujingSms with the call index, the company user ID, the text, the receiving
        ''' phone and the winning plate, then insert it through this manager using databaseStr.
        ''' </summary>
        Dim yuJingSmsManager As ClassZenrirenYujingSmsManager = New ClassZenrirenYujingSmsManager
        ''' <summary>
        ''' 司机抢单信息管理器
        ''' </summary>
        Dim taxiDriverAckInfoManager As New ClassTaxiDriverAckInfoManager
        ''' <summary>
        ''' 语音下发缓存管理器
        ''' </summary>
        Dim voiceSendCache As ClassTaxiVoiceSendCache
        ''' <summary>
        ''' Resolves a departure address to a ClassZipCode, whose region and city names drive
        ''' company selection, and shortens addresses through CompactAddrXian. INitZipCode fills it,
        ''' and DBInitOk passes it to listeners.
        ''' </summary>
        Dim zipCodeManager As New ClassZipCodeManager
        ''' <summary>
        ''' 短信消息头
        ''' </summary>
        Const headFlag As Byte = &H7E
        ''' <summary>
        ''' 短信消息尾
        ''' </summary>
        Const endFlag As Byte = &H7F
        ''' <summary>
        ''' 电话黑名单HASH
        ''' </summary>
        Dim blackPhoneHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' 车辆信息管理器
        ''' </summary>
        Dim vehicleInfoManager As New ClassVehicleInfoManager
        ''' <summary>
        ''' 出租车企业信息管理器
        ''' </summary>
        Dim taxiCompanyInfoManager As New ClassTaxiCompanyInfoManager
        ''' <summary>
        ''' 用户语音对应表
        ''' </summary>
        Dim voiceHash As Hashtable = Hashtable.Synchronized(New Hashtable())
        ''' <summary>
        ''' 最后用户id/callid
        ''' </summary>
        Dim lastUserIdCallIdHash As Hashtable = Hashtable.Synchronized(New Hashtable())
        ''' <summary>
        ''' 最后用户id/告警确认结果时间hash
        ''' </summary>
        Dim lastDriverAckHash As Hashtable = Hashtable.Synchronized(New Hashtable())
        ''' <summary>
        ''' Snapshot file for lastUserIdCallIdHash in the application directory. SaveVoiceHash
        ''' overwrites it and ReadVoiceHash loads it back.
        ''' </summary>
        Dim voiceHashFile As String = My.Application.Info.DirectoryPath & "\voiceHash.mem"
        ''' <summary>
        ''' Snapshot file for lastDriverAckHash, with the same write and read cycle as
        ''' voiceHashFile.
        ''' </summary>
        Dim driverAckHashFile As String = My.Application.Info.DirectoryPath & "\driverAckHashFile.mem"
        ''' <summary>
        ''' Connection string kept by INitZipCode. It is used by EndTaxiDriverHttp, by every
        ''' taxiCallMsgManager.Update, by ReinitZonesByCompanyId and by the heartbeat overload of
        ''' ChannelUpdate when it builds a new user. Until INitZipCode runs, all of these receive
        ''' the initial value.
        ''' </summary>
        Dim databaseStr As String = ""
        ''' <summary>
        ''' Raised only at the end of INitZipCode, after zip codes and company info are both loaded,
        ''' so listeners get managers that already hold their data.
        ''' </summary>
        Public Event DBInitOk(ByVal sender As Object, ByVal zipCodeManager As ClassZipCodeManager, _
                                     ByVal tci As ClassTaxiCompanyInfoManager)
        ''' <summary>
        ''' 出租车callMsg管理器
        ''' </summary>
        Dim taxiCallMsgManager As New ClassTaxiCallMsgManager

        ''' <summary>
        ''' Returns the shared field itself, so callers see whatever INitZipCode loaded into it.
        ''' </summary>
        Public Function GetZipCodeManager() As ClassZipCodeManager
            Return zipCodeManager
        End Function

        ''' <summary>
        ''' Replaces the vehicle manager that both grab paths use to turn the last 12 characters of
        ''' a terminal ID into plate, owner and owner phone.
        ''' </summary>
        Public Sub SetVehicleinfoManager(ByVal viManager As ClassVehicleInfoManager)
            vehicleInfoManager = viManager
        End Sub

        ''' <summary>
        ''' 设置禁发电话名单
        ''' </summary>
        ''' <param name="bpl"></param>
        Public Sub SetBlackPhoneList(ByVal bpl As List(Of ClassTaxiCallPhoneBlack))
            ' A Nothing list is ignored and the current blacklist stays. An empty list clears it.
            ' Entries are keyed by the tel string, so a number listed twice keeps the last entry's
            ' Clone.
            If bpl IsNot Nothing Then
                blackPhoneHash.Clear()
                For Each bp As ClassTaxiCallPhoneBlack In bpl
                    blackPhoneHash.Item(bp.tel) = bp.Clone
                Next
            End If
        End Sub

        ''' <summary>
        ''' Concatenates the position lists of every user in voiceHash. The order follows Hashtable
        ''' enumeration and has no defined sequence.
        ''' </summary>
        Public Function GetPositionList() As List(Of ClassSendMsg)
            Dim result As New List(Of ClassSendMsg)
            For Each cvu As ClassTaxiVoiceUserID In voiceHash.Values
                result.AddRange(cvu.GetPositionList)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Loads reference data in a fixed order: zip codes, then company info, then DBInitOk. The
        ''' connection string is kept in databaseStr for later database work, so this should run
        ''' before terminals log in or text orders are dispatched.
        ''' </summary>
        Public Sub INitZipCode(ByVal dbStr As String)
            databaseStr = dbStr

            My.Application.Log.WriteEntry("开始初始化Zipcode")

            zipCodeManager.InitFromDB(dbStr)
            My.Application.Log.WriteEntry("结束初始化Zipcode，开始初始化taxicompanyInfo")
            '初始化taxicompanyInfoManager
            taxiCompanyInfoManager.Init(dbStr)
            My.Application.Log.WriteEntry("结束初始化taxicompanyInfo")

            RaiseEvent DBInitOk(Me, zipCodeManager, taxiCompanyInfoManager)
        End Sub

        ''' <summary>
        ''' 根据user读取最后一个calid，并把callid设置到相应的呼叫信息中
        ''' </summary>
        ''' <param name="userID"></param>
        Public Sub InitCallIDByUserID(ByVal userID As String)
            ' Restores a user's saved call counter and driver-ack history. ChannelUpdate calls
            ' this only when it first creates the user. Entries come from lastUserIdCallIdHash and
            ' lastDriverAckHash, which ReadVoiceHash fills from disk and SaveVoiceHash refreshes
            ' from live users.
            Dim tuic As ClassTaxiUserIDCallID
            Try
                tuic = lastUserIdCallIdHash.Item(userID)
                If tuic IsNot Nothing Then
                    Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(tuic.UserID)

                    If cvu IsNot Nothing Then
                        ' A saved counter above 65530 restarts at 0 instead of resuming, so the
                        ' UInt16 call index is never resumed at the top of its range. For example,
                        ' a saved 65531 gives 0, while a saved 1200 resumes at 1200.
                        If tuic.CallID > 65530 Then
                            cvu.SetCallIndex(0)
                        Else
                            cvu.SetCallIndex(tuic.CallID)
                        End If

                    End If
                    ' The entry is consumed once. A later reconnect of the same user after a
                    ' restart then cannot reapply an older counter over the live one.
                    lastUserIdCallIdHash.Remove(userID)


                    ' The per-user SortedDictionary of string to DateTime that SaveVoiceHash took
                    ' from GetdriverAckRecordHash is handed back through SetdriverAckRecordHash.
                    Dim dict As SortedDictionary(Of String, DateTime) = lastDriverAckHash.Item(userID)
                    If dict IsNot Nothing Then
                        cvu.SetdriverAckRecordHash(dict)
                    End If
                End If
                ' Zones are reloaded for the user whether or not a saved entry existed; exceptions
                ' from either step are logged with the user ID.
                ReinitZonesByCompanyId(userID)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "InitCallIDByUserID" & userID)
            End Try

        End Sub
#Region "voiceHash 存盘"
        ''' <summary>
        ''' Works in two passes. First it copies each online user's current call index and
        ''' driver-ack history into the snapshot tables, then it writes both tables to disk. A
        ''' failure for one user is logged and the others still go through.
        ''' </summary>
        Public Sub SaveVoiceHash()
            Try
                ' Entries loaded from disk for users who have not logged in yet are still in the
                ' tables, so they are written back unchanged with the live ones.
                For Each cvu As ClassTaxiVoiceUserID In voiceHash.Values
                    Try
                        Dim tuic As New ClassTaxiUserIDCallID(cvu.UserId, cvu.GetCallIndex)
                        lastUserIdCallIdHash.Item(cvu.UserId) = tuic
                        My.Application.Log.WriteEntry(String.Format("保存,userID:{0},callIndex:{1}", tuic.UserID, tuic.CallID))
                        lastDriverAckHash.Item(cvu.UserId) = cvu.GetdriverAckRecordHash
                    Catch ex1111 As Exception
                        My.Application.Log.WriteException(ex1111, TraceEventType.Critical, "SaveVoiceHash111")
                    End Try

                Next
                ' FileMode.Create replaces any earlier snapshot file rather than appending to it.
                ModulePublicFunction.SaveMemFileFromHashtable(voiceHashFile, lastUserIdCallIdHash, "SaveVoiceHashFile", FileMode.Create)
                ModulePublicFunction.SaveMemFileFromHashtable(driverAckHashFile, lastDriverAckHash, "SaveDriverAckHashFile", FileMode.Create)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SaveVoiceHash")
            End Try

        End Sub
        ''' <summary>
        ''' Replaces each snapshot table with its file contents. A table whose file read yields
        ''' Nothing keeps what it had. Run this before terminals log in, because InitCallIDByUserID
        ''' consults these tables only when a user is first created.
        ''' </summary>
        Public Sub ReadVoiceHash()
            Try
                Dim newUserCallHash As Hashtable = ModulePublicFunction.ReadMemFile2Hashtable(voiceHashFile)
                If newUserCallHash IsNot Nothing Then
                    lastUserIdCallIdHash = newUserCallHash
                End If
                Dim newdriverAckHash As Hashtable = ModulePublicFunction.ReadMemFile2Hashtable(driverAckHashFile)
                If newdriverAckHash IsNot Nothing Then
                    lastDriverAckHash = newdriverAckHash
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadVoiceHash")
            End Try

        End Sub
#End Region

        ''' <summary>
        ''' 呼叫转移收到异常包时触发
        ''' </summary>
        ''' <param name="errPacket"></param>
        ''' <param name="remainPacket"></param>
        Public Event RecErrPacket(ByVal o As Object, ByVal errPacket As Byte(), ByVal remainPacket As Byte())
        ''' <summary>
        ''' 当收到收到司机确认时触发
        ''' </summary>
        Public Event RecDriverAck(ByVal o As Object, ByVal ackTid As String, ByVal ackVno As String, ByVal ackDriverPhone As String, _
                                  ByVal callIndex As UInt16, ByVal companyID As String, _
                                  ByVal callPhoneNum As String, ByVal driverAddr As String, ByVal callSrc As EnumAccessDeviceType, ByVal ackLng As Double, ByVal ackLat As Double)
        Public Event SendTaxiCallSms(ByVal o As Object, ByVal callPhone As String, ByVal ackTid As String, ByVal ackVno As String, ByVal ackDriverPhone As String, ByVal ackAddr As String, ByVal taxiCompanyName As String, ByVal result As EnumVoiceCmdResult, _
                       ByVal callId As UInt16, ByVal companyID As String, ByVal sendSms As String, ByVal callSrc As EnumAccessDeviceType, ByVal lng As Decimal, ByVal lat As Decimal)
        ''' <summary>
        ''' 语音收到需要向手机发短信请求时触发
        ''' </summary>
        Public Event NeedSendCallPhoneToMobile(ByVal o As Object, ByVal callPhone As String, ByVal ackTid As String)
        ''' <summary>
        ''' 收到叫车命令时发生
        ''' </summary>
        Public Event TaxiCall(ByVal o As Object, ByVal phoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal result As EnumVoiceCmdResult, _
                       ByVal callId As UInt16, ByVal companyID As String, ByVal callData As Byte(), ByVal lng As Decimal, ByVal lat As Decimal)

        ''' <summary>
        ''' 收到一个已完成语音文件的上传时触发
        ''' </summary>
        ''' <param name="phoneNum"></param>
        ''' <param name="callSrc">叫车来源</param>
        ''' <param name="callChannel"></param>
        ''' <param name="result"></param>
        ''' <param name="callId"></param>
        ''' <param name="companyID"></param>
        ''' <param name="callData"></param>
        Public Event TaxiCallVoiceRcvEnd(ByVal o As Object, ByVal phoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal result As EnumVoiceCmdResult, _
                       ByVal callId As UInt16, ByVal companyID As String, ByVal callData As Byte(), ByVal dbSn As Integer)

        ''' <param name="callPhone">司机要发送短信的电话号码</param>
        Public Event NeedSendCallUserinfoToDriver(ByVal sender As Object, ByVal callPhone As String, ByVal depAddr As String, ByVal destAddr As String, ByVal ackTid As String, ByVal ackVno As String)

        ''' <summary>
        ''' isWriteLog becomes _isWriteFileLog, which the grab handlers use for their acks and extra
        ''' log lines, and it also configures the send cache. callSmsModel becomes the passenger SMS
        ''' template used by both success handlers.
        ''' </summary>
        Sub New(ByVal isWriteLog As Boolean, ByVal callSmsModel As String)
            _isWriteFileLog = isWriteLog
            _callSmsModel = callSmsModel
            voiceSendCache = New ClassTaxiVoiceSendCache(isWriteLog)
        End Sub

        Public Event userCallAckEvent(ByVal o As Object, ByVal callDate As DateTime, ByVal callIndex As UInt16, ByVal callPhoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal userID As String, ByVal acked As EnumTaxiCallAckResult, ByVal callData As Byte())
        ''' <summary>
        ''' Relays a user object's userCallAckEvent unchanged. Both ChannelUpdate overloads
        ''' subscribe it on every user they create.
        ''' </summary>
        Sub userCallAck(ByVal o As Object, ByVal callDate As DateTime, ByVal callIndex As UInt16, ByVal callPhoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal userID As String, ByVal acked As EnumTaxiCallAckResult, ByVal callData As Byte())
            RaiseEvent userCallAckEvent(o, callDate, callIndex, callPhoneNum, callSrc, userID, acked, callData)
        End Sub

        Public Event SpeakOverEvent(ByVal o As Object, ByVal tid As String, ByVal channelId As Byte, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal data As Byte(), ByVal userID As String)
        ''' <summary>
        ''' Relays a user object's speakOverEvent unchanged. It is subscribed the same way as
        ''' userCallAck.
        ''' </summary>
        Public Sub SubSpeakOverEvent(ByVal o As Object, ByVal tid As String, ByVal channelId As Byte, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal data As Byte(), ByVal userID As String)
            RaiseEvent SpeakOverEvent(o, tid, channelId, startTime, endTime, data, userID)

        End Sub


        ''' <summary>
        ''' Treats sendObj as the call channel and logs the provider result with the caller's phone,
        ''' or only the result when the channel is Nothing. A failing cast is caught and logged.
        ''' </summary>
        Private Sub smsManager_sendOver(ByVal sender As Object, ByVal sendResult As ClassLcqxtReturnsms, ByVal sendObj As Object)
            Dim cvc As ClassTaxiCallVoiceChannel
            Try
                cvc = sendObj
                If sendResult IsNot Nothing Then
                    With sendResult
                        If cvc IsNot Nothing Then
                            My.Application.Log.WriteEntry(String.Format("{0}短信发送结果{1}", cvc.callPhoneNum, .ToString, cvc.ToString))
                        Else
                            My.Application.Log.WriteEntry(String.Format("cvc is nothing,{0}", .ToString))
                        End If

                    End With
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "smsManager_sendOver")
            End Try

        End Sub
#Region "命令返回"

#Region "叫车相关终端上传命令 1-10"
        ''' <summary>
        ''' 调度上线
        ''' </summary>
        ''' <param name="userID"></param>
        ''' <param name="channelId"></param>
        ''' <param name="tid"></param>
        ''' <param name="itcp"></param>
        Public Function ChannelUpdate(ByVal userID As String, ByVal channelId As Byte, ByVal tid As String, ByVal itcp As TITCP, ByVal isWriteLog As Boolean) As EnumVoiceCmdResult
            ' A known user gets the update delegated to its object. An unknown user is created,
            ' gets its events wired, is stored in voiceHash, and has its counter and zones
            ' restored. If another thread stored the same userID first, voiceHash.Add throws and
            ' the caller gets 失败_服务端出错.
            Try
                If voiceHash IsNot Nothing Then
                    Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                    If cvu IsNot Nothing Then
                        Return cvu.ChannelUpdate(tid, channelId, itcp, isWriteLog)
                    Else
                        cvu = New ClassTaxiVoiceUserID(userID, tid, channelId, itcp, isWriteLog)
                        ' Removing before adding keeps the relay from being attached twice to the
                        ' same event.
                        RemoveHandler cvu.userCallAckEvent, AddressOf userCallAck
                        AddHandler cvu.userCallAckEvent, AddressOf userCallAck
                        ' InitCallIDByUserID looks the user up in voiceHash, so it must run after
                        ' this Add or it finds nothing to restore.
                        voiceHash.Add(userID, cvu)
                        '为该用户设置callIndex
                        InitCallIDByUserID(userID)

                        RemoveHandler cvu.speakOverEvent, AddressOf SubSpeakOverEvent
                        AddHandler cvu.speakOverEvent, AddressOf SubSpeakOverEvent
                        Return EnumVoiceCmdResult.成功
                    End If
                Else
                    Return EnumVoiceCmdResult.失败_内存表未初始化
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceManager_ChannelUpdate")
            End Try
            Return EnumVoiceCmdResult.失败_服务端出错
        End Function
        ''' <summary>
        ''' 调度上线
        ''' </summary>
        ''' <param name="userID"></param>
        ''' <param name="channelId"></param>
        ''' <param name="tid"></param>
        ''' <param name="itcp"></param>
        Public Function ChannelUpdate(ByVal userID As String, ByVal channelId As Byte, ByVal tid As String, ByVal itcp As TITCP, ByVal isWriteLog As Boolean, _
                                      ByVal lng As Double, ByVal lat As Double, ByVal isValide As EnumIsValideGps, ByVal accState As EnumIsPowerOn, _
                                      ByVal loadOnState As EnumLoadOnState) As EnumVoiceCmdResult
            ' Overload used by heartbeats. It also carries longitude, latitude, GPS validity,
            ' ignition and load state, and gives a new user databaseStr for its zone loading.
            Try
                If voiceHash IsNot Nothing Then
                    Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                    If cvu IsNot Nothing Then
                        Return cvu.ChannelUpdate(tid, channelId, itcp, isWriteLog, lng, lat, isValide, accState, loadOnState)
                    Else
                        ' The same creation sequence as the plain overload: construct, wire
                        ' userCallAck, store, restore counter and zones, then wire the speak-over
                        ' relay.
                        cvu = New ClassTaxiVoiceUserID(userID, tid, channelId, itcp, isWriteLog, lng, lat, isValide, accState, loadOnState, databaseStr)
                        RemoveHandler cvu.userCallAckEvent, AddressOf userCallAck
                        AddHandler cvu.userCallAckEvent, AddressOf userCallAck
                        voiceHash.Add(userID, cvu)
                        '为该用户设置callIndex
                        InitCallIDByUserID(userID)

                        RemoveHandler cvu.speakOverEvent, AddressOf SubSpeakOverEvent
                        AddHandler cvu.speakOverEvent, AddressOf SubSpeakOverEvent
                        Return EnumVoiceCmdResult.成功
                    End If
                Else
                    Return EnumVoiceCmdResult.失败_内存表未初始化
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceManager_ChannelUpdate")
            End Try
            Return EnumVoiceCmdResult.失败_服务端出错
        End Function
        ''' <summary>
        ''' 调度下线
        ''' </summary>
        ''' <param name="userID"></param>
        ''' <param name="channelId"></param>
        ''' <param name="tid"></param>
        Public Function ChannelDelete(ByVal userID As String, ByVal channelId As Byte, ByVal tid As String) As EnumVoiceCmdResult
            ' Removes only the terminal's channel membership inside the user object. The user
            ' stays in voiceHash, so its call counter and history remain available to
            ' SaveVoiceHash.
            Try

                If voiceHash IsNot Nothing Then
                    Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                    If cvu IsNot Nothing Then
                        Return cvu.ChannelDelete(tid, channelId)
                    Else
                        Return EnumVoiceCmdResult.失败_用户不存在
                    End If
                Else
                    Return EnumVoiceCmdResult.失败_内存表未初始化
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceManager_ChannelDelete")
            End Try
            Return EnumVoiceCmdResult.失败_服务端出错
        End Function

        ''' <summary>
        ''' 解析收到的数据包，完整包交给BatchRecEntirePacket处理
        ''' </summary>
        Public Sub BatchRec(ByVal recBytes As Byte(), ByVal itcp As TITCP, ByVal isSingleTest As Boolean, ByVal writeFile As Boolean, _
                            ByRef remainData As Byte(), ByVal smsCustomerId As Integer, ByVal smsUserName As String, ByVal smsPwd As String, _
                            ByVal gaoDeKey As String, ByVal dbStr As String, ByVal smsProvider As EnumSmsProvider)
            ' Reads this frame layout: header 0x7E, command byte, 10-byte BCD terminal ID, 5-byte
            ' BCD user ID, channel byte, 2-byte payload length, payload, tail 0x7F. The fixed part
            ' is 20 bytes plus the tail, hence the 21-byte minimum. remainData returns unconsumed
            ' bytes for the caller to prepend to its next read.
            Try
                ' Builds a zero-length array by shrinking a one-element array. That one instance
                ' is the starting remainData and the empty payload of every ack sent while this
                ' buffer is handled.
                Dim emptyData As Byte() = New Byte(0) {}
                System.Array.Resize(emptyData, 0)
                remainData = emptyData
                ' Fewer than 21 bytes cannot hold even an empty frame, so the whole buffer goes
                ' back as remainData to wait for more data.
                If recBytes.Length >= 21 Then
                    ' Bytes before the first header are skipped. If there is no header, or fewer
                    ' than 21 bytes follow it, RecErrPacket is raised and remainData stays empty,
                    ' so those bytes are dropped.
                    Dim index As Integer = System.Array.IndexOf(recBytes, headFlag)
                    If index >= 0 And recBytes.Length - index >= 21 Then
                        Dim head As Byte = recBytes(index)
                        index += 1
                        Dim cmd As EnumVoiceCmd = CType(recBytes(index), EnumVoiceCmd)
                        index += 1
                        ' Ten BCD bytes give a 20-digit terminal ID. SendPincheCancelCmd pads IDs
                        ' to the same width, and the grab paths use its last 12 characters for
                        ' vehicle lookup.
                        Dim tid As String = GetBCDStr(recBytes, 10, index)
                        index += 10
                        Dim userID As String = GetBCDStr(recBytes, 5, index)
                        index += 5
                        Dim channelID As Byte = recBytes(index)
                        index += 1
                        ' Worked example: the header is at offset 0 and the length bytes give 4.
                        ' index is now 20, so the complete frame needs 20 + 4 + 1 = 25 bytes.
                        Dim dataLen As Integer = GetShortFromByteArray(recBytes, index)
                        index += 2
                        ' An incomplete frame is handed back whole, including any bytes skipped
                        ' before its header, and nothing in it is processed yet.
                        If recBytes.Length < dataLen + index + 1 Then
                            remainData = recBytes
                            Return
                        End If
                        Dim data As Byte() = New Byte(dataLen - 1) {}
                        System.Array.Copy(recBytes, index, data, 0, dataLen)
                        index += dataLen
                        Dim tail As Byte = recBytes(index)
                        index += 1
                        ' A wrong tail raises RecErrPacket, and the rest of the buffer, including
                        ' any later frames, is not parsed.
                        If tail = endFlag Then
                            BatchRecEntirePacket(userID, channelID, tid, itcp, writeFile, emptyData, isSingleTest, data, cmd, smsCustomerId, smsUserName, smsPwd, gaoDeKey, dbStr, recBytes, smsProvider)
                            ' Bytes after the tail are parsed by a recursive call. That call sets
                            ' remainData, so a partial trailing frame is what reaches the caller.
                            ' For example, a 25-byte frame in a 40-byte buffer leaves 15 bytes for
                            ' the next pass.
                            If index < recBytes.Length Then
                                Dim remainBytes As Byte() = New Byte(0) {}
                                System.Array.Resize(remainBytes, recBytes.Length - index)
                                System.Array.Copy(recBytes, index, remainBytes, 0, remainBytes.Length)
                                BatchRec(remainBytes, itcp, isSingleTest, writeFile, remainData, smsCustomerId, smsUserName, smsPwd, gaoDeKey, dbStr, smsProvider)
                            End If
                        Else
                            RaiseEvent RecErrPacket(recBytes, recBytes, remainData)
                        End If
                    Else
                        RaiseEvent RecErrPacket(recBytes, recBytes, remainData)
                    End If
                Else
                    remainData = recBytes
                End If
            Catch ex As Exception
                ' The raw buffer is logged in hex. remainData keeps whatever was assigned before
                ' the failure.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceManager_BatchRec:" & BitConverter.ToString(recBytes))
            End Try
        End Sub

        Private Sub BatchRecEntirePacket(ByVal userID As String, ByVal channelID As Byte, ByVal tid As String, _
                                         ByVal itcp As TITCP, ByVal writeFile As Boolean, ByVal emptyData As Byte(), _
                                         ByVal isSingleTest As Boolean, ByVal data() As Byte, ByVal cmd As EnumVoiceCmd, _
                                         ByVal smsCustomerID As Integer, ByVal smsUserName As String, ByVal smsPwd As String, ByVal gaoDeKey As String, ByVal dbStr As String, ByVal recBytes As Byte(), _
                                         ByVal smsProvider As EnumSmsProvider)
            ' Dispatches one complete frame by command. Most branches look the user up in
            ' voiceHash and answer through SendAckCmd on the same connection, sometimes also
            ' raising an event for the host. Unlisted commands and 就近调度 get no ack.
            Try
                ' Holds the ChannelUpdate or ChannelDelete outcome that becomes the ack result in
                ' the login, logout, channel-switch and heartbeat branches.
                Dim result As EnumVoiceCmdResult = EnumVoiceCmdResult.失败
                Select Case cmd
                    Case EnumVoiceCmd.登陆确认
                        result = ChannelUpdate(userID, channelID, tid, itcp, writeFile)
                        SendAckCmd(EnumVoiceCmd.登陆确认, result, emptyData, itcp, writeFile, tid)
                    Case EnumVoiceCmd.注销
                        result = ChannelDelete(userID, channelID, tid)
                        SendAckCmd(EnumVoiceCmd.注销, result, emptyData, itcp, writeFile, tid)
                    Case EnumVoiceCmd.频道切换通知
                        ' data(0) is the channel being left. The terminal is removed there first,
                        ' and added to the channel named in the frame header only if that removal
                        ' succeeded. Otherwise the removal failure is returned in the ack.
                        Dim targetChannelID As Byte = data(0)
                        Dim deleteAckResult As EnumVoiceCmdResult = ChannelDelete(userID, targetChannelID, tid)
                        If deleteAckResult = EnumVoiceCmdResult.成功 Then
                            result = ChannelUpdate(userID, channelID, tid, itcp, writeFile)
                            SendAckCmd(EnumVoiceCmd.频道切换通知确认, result, emptyData, itcp, writeFile, tid)
                        Else
                            SendAckCmd(EnumVoiceCmd.频道切换通知确认, deleteAckResult, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.强插通话


                        ' This has its own handler, so a bad payload is logged with the frame
                        ' bytes and stack trace. In that case no ack is sent.
                        Try
                            Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                            If voiceUserID IsNot Nothing Then
                                ' Only a terminal on channel 0 may force its way into another
                                ' channel. Anyone else gets 失败_您没有强插权限 and nothing is forwarded.
                                If channelID <> 0 Then
                                    SendAckCmd(EnumVoiceCmd.强插通话确认, EnumVoiceCmdResult.失败_您没有强插权限, emptyData, itcp, writeFile, tid)
                                    If writeFile Then
                                        My.Application.Log.WriteEntry(String.Format("强插通话,失败_您没有强插权限tid:{0}, channelID:{1}", tid, channelID))
                                    End If
                                Else
                                    ' data(0) is the target channel, and ReqForceSpeak's return
                                    ' value becomes the ack result.
                                    Dim targetChannel As Byte = data(0)
                                    SendAckCmd(EnumVoiceCmd.强插通话确认, voiceUserID.ReqForceSpeak(targetChannel, tid, itcp, writeFile, emptyData), emptyData, itcp, writeFile, tid)
                                    If writeFile Then
                                        My.Application.Log.WriteEntry(String.Format("强插通话,强插通话确认tid:{0}, channelID:{1},targetChannel:{2}", tid, channelID, targetChannel))
                                    End If


                                    ' Bytes after the first are voice carried in the request
                                    ' itself, and they are broadcast immediately. For example, a
                                    ' 5-byte payload yields a 4-byte copy of data(1) through
                                    ' data(4).
                                    If data.Length > 1 Then
                                        Dim datatmp As Byte() = New Byte(data.Length - 1 - 1) {}
                                        Array.Copy(data, 1, datatmp, 0, datatmp.Length)
                                        voiceUserID.SendVoiceMsgToAll(tid, itcp, isSingleTest, writeFile, datatmp, EnumVoiceCmd.TITCP_DATA, EnumVoiceCmdResult.成功)
                                    End If

                                End If
                            Else
                                SendAckCmd(EnumVoiceCmd.强插通话确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                                If writeFile Then
                                    My.Application.Log.WriteEntry(String.Format("强插通话确认,失败_失败_用户不存在tid:{0}, channelID:{1}", tid, channelID))
                                End If
                            End If
                        Catch ex1 As Exception
                            My.Application.Log.WriteException(ex1, TraceEventType.Critical, String.Format("强插通话确认,data:{0},recBytes:{1},st:{2}", BitConverter.ToString(data), BitConverter.ToString(recBytes), ex1.StackTrace))

                        End Try

                    Case EnumVoiceCmd.申请通话
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            ' The voice carried in the request is broadcast only when the floor
                            ' was granted; the ack is sent first in both cases.
                            Dim reqResult As EnumVoiceCmdResult = voiceUserID.ReqSpeak(tid, channelID, itcp)
                            SendAckCmd(EnumVoiceCmd.申请通话确认, reqResult, emptyData, itcp, writeFile, tid)
                            If reqResult = EnumVoiceCmdResult.成功 Then
                                voiceUserID.SendVoiceMsgToAll(tid, itcp, isSingleTest, writeFile, data, EnumVoiceCmd.TITCP_DATA, EnumVoiceCmdResult.成功, channelID)
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.申请通话确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If

                    Case EnumVoiceCmd.结束通话
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim endResult As EnumVoiceCmdResult = voiceUserID.EndSpeak(tid, channelID, itcp, writeFile)
                            SendAckCmd(EnumVoiceCmd.结束通话确认, endResult, emptyData, itcp, writeFile, tid)
                        Else
                            SendAckCmd(EnumVoiceCmd.结束通话确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If

                    Case EnumVoiceCmd.通话
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            ' The payload is wrapped once into a complete 通话确认 frame, which the
                            ' user object forwards to the channel. GetAckCmd returns Nothing only
                            ' when it throws, and then the sender gets 失败_通话内容为空.
                            Dim sendData As Byte() = GetAckCmd(EnumVoiceCmd.通话确认, EnumVoiceCmdResult.成功, data)
                            If sendData IsNot Nothing Then
                                voiceUserID.SendVoice(tid, channelID, sendData, isSingleTest, writeFile, data)
                            Else
                                SendAckCmd(EnumVoiceCmd.通话确认, EnumVoiceCmdResult.失败_通话内容为空, emptyData, itcp, writeFile, tid)
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.通话确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If


                    Case EnumVoiceCmd.心跳包
                        ' These defaults are used when the payload has 10 bytes or fewer: zero
                        ' position, invalid GPS, ignition off, load state 反转.
                        Dim lng As Double = 0.0
                        Dim lat As Double = 0.0
                        Dim isValid As EnumIsValideGps = EnumIsValideGps.无效
                        Dim accState As EnumIsPowerOn = EnumIsPowerOn.熄火
                        Dim loadOnState As EnumLoadOnState = EnumLoadOnState.反转
                        ' Heartbeat payload: longitude (4), latitude (4), GPS validity, ignition,
                        ' load state, two unread bytes, then an optional car-pool status and
                        ' count. More than 10 bytes guarantees that index 10, the load state,
                        ' exists.
                        If data.Length > 10 Then
                            Dim ind As Integer = 0

                            ' Coordinates arrive as integers in units of 1/100000 degree. For
                            ' example, 11634567 becomes 116.34567.
                            lng = GetDWordFromByte(data, ind) / 100000.0
                            ind += 4
                            lat = GetDWordFromByte(data, ind) / 100000.0
                            ind += 4
                            isValid = data(ind)
                            ind += 1

                            accState = CType(data(ind), EnumIsPowerOn)
                            ind += 1
                            loadOnState = CType(data(ind), EnumLoadOnState)
                            ind += 1
                            ' Indexes 11 and 12 are stepped over without being read, so the
                            ' car-pool status starts at index 13.
                            ind += 1
                            ind += 1
                            '判断是否发送拼车重大事件
                            If data.Length > 14 Then
                                Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                                Dim sb As New StringBuilder()
                                sb.AppendLine("收到拼车状态心跳")
                                If voiceUserID IsNot Nothing Then
                                    Dim requestCmd As Byte = data(ind)
                                    ind += 1
                                    Dim cnt As Byte = data(ind)
                                    sb.AppendLine(String.Format("拼车状态:{0},总数:{1}", requestCmd, cnt))
                                    ' 拼车预备 and 在拼车状态 both pass the rider count with zero invalid
                                    ' riders and the heartbeat position. 不是拼车状态 changes nothing.
                                    Select Case requestCmd
                                        Case EnumIsPinCheStatus.不是拼车状态
                                        Case EnumIsPinCheStatus.拼车预备
                                            voiceUserID.BatchPinCheUpdate(tid, cnt, 0, New Decimal(lng), New Decimal(lat))
                                        Case EnumIsPinCheStatus.在拼车状态
                                            voiceUserID.BatchPinCheUpdate(tid, cnt, 0, New Decimal(lng), New Decimal(lat))
                                    End Select
                                Else
                                    sb.AppendLine("不在用户内")
                                End If
                                My.Application.Log.WriteEntry(sb.ToString)
                            End If

                        End If

                        ' Every heartbeat also runs the login path. A terminal that sends
                        ' heartbeats without having logged in is therefore created as a user here,
                        ' and the ack carries that outcome.
                        result = ChannelUpdate(userID, channelID, tid, itcp, writeFile, lng, lat, isValid, accState, loadOnState)

                        SendAckCmd(EnumVoiceCmd.心跳包确认, result, emptyData, itcp, writeFile, tid)
                    Case EnumVoiceCmd.监听
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim targetChannel As Byte = data(0)
                            ' Monitoring is limited to channel 0 in the same way as force-speak;
                            ' data(0) names the channel to monitor.
                            If channelID <> 0 Then
                                SendAckCmd(EnumVoiceCmd.监听确认, EnumVoiceCmdResult.失败_您没有监听权限, emptyData, itcp, writeFile, tid)
                            Else
                                SendAckCmd(EnumVoiceCmd.监听确认, voiceUserID.ReqListen(targetChannel, tid, itcp, writeFile, emptyData), emptyData, itcp, writeFile, tid)
                            End If

                        Else
                            SendAckCmd(EnumVoiceCmd.监听确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.结束监听
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            If channelID <> 0 Then
                                SendAckCmd(EnumVoiceCmd.结束监听确认, EnumVoiceCmdResult.失败_您没有监听权限, emptyData, itcp, writeFile, tid)
                            Else
                                ' channelID is necessarily 0 in this branch, so ReqEndListen
                                ' always receives 0.
                                SendAckCmd(EnumVoiceCmd.结束监听确认, voiceUserID.ReqEndListen(tid, writeFile, channelID), emptyData, itcp, writeFile, tid)
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.结束监听确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.结束强插
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            If channelID <> 0 Then
                                SendAckCmd(EnumVoiceCmd.结束强插确认, EnumVoiceCmdResult.失败_您没有强插权限, emptyData, itcp, writeFile, tid)
                            Else
                                ' As with ending a monitor, only channel 0 may end a force-speak,
                                ' and it passes 0 as its channel.
                                SendAckCmd(EnumVoiceCmd.结束强插确认, voiceUserID.ReqEndForceSpeak(tid, writeFile, channelID), emptyData, itcp, writeFile, tid)
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.结束强插确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.获取位置信息
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim msp As ClassSendMsg = voiceUserID.GetPosition(tid)
                            ' Without a stored position for this terminal, an empty ClassSendMsg
                            ' supplies the coordinates reported with TaxiCall.
                            If msp Is Nothing Then
                                msp = New ClassSendMsg
                            End If
                            ' Channel 0xFF marks a phone-call upload request. Payload: source
                            ' type, caller channel, 2-byte call ID, phone length, phone digits,
                            ' optional sort byte. Every outcome, including failures, raises
                            ' TaxiCall with the result.
                            If channelID = &HFF Then
                                '电话叫车命令
                                Dim pos As Integer = 0
                                Dim callDeviceType As EnumAccessDeviceType = data(pos)
                                pos += 1
                                Dim callChannel As Byte = data(pos)
                                pos += 1
                                Dim callID As UInt16 = GetWordFromByte(data, pos)
                                pos += 2
                                Dim callPhoneNumLen As Byte = data(pos)
                                pos += 1
                                Dim callPhone As String = GetStringFromByteArray(data, callPhoneNumLen, pos)
                                If callPhone.Length = 0 Then
                                    SendAckCmd(EnumVoiceCmd.申请上传叫车语音确认, EnumVoiceCmdResult.失败_电话号码不能为空, emptyData, itcp, writeFile, tid)
                                    RaiseEvent TaxiCall(data, callPhone, callDeviceType, callChannel, EnumVoiceCmdResult.失败_电话号码不能为空, 0, userID, emptyData, New Decimal(msp.MyRecLongtitude), New Decimal(msp.MyRecLatitude))
                                    Return
                                End If
                                pos += callPhoneNumLen
                                ' A missing or zero sort byte becomes -1; any other byte value is
                                ' passed on as is.
                                Dim sortTermResult As Integer = -1
                                If data.Length > pos Then
                                    If data(pos) = 0 Then
                                        sortTermResult = -1
                                    Else
                                        sortTermResult = data(pos)
                                    End If
                                End If

                                ' If a sort value is present and the user already has at least one
                                ' car-pool rider, the call is registered as 电话拼车 instead of the
                                ' source type in the frame.
                                If sortTermResult <> -1 Then
                                    Dim pincheCount As Integer = voiceUserID.GetPinCheCount
                                    If pincheCount > 0 Then
                                        callDeviceType = EnumAccessDeviceType.电话拼车
                                    End If
                                End If
                                ' AddCallVoice allocates the call index used from here on. It
                                ' returns to the terminal as two bytes in the ack and to the host
                                ' through TaxiCall. The call ID in the request is not used here.
                                Dim rslt As UInt16 = voiceUserID.AddCallVoice(callPhone, callDeviceType, channelID, userID, sortTermResult)
                                Dim rsltAry As Byte() = ConvertShortToArray(rslt)
                                SendAckCmd(EnumVoiceCmd.申请上传叫车语音确认, EnumVoiceCmdResult.成功, rsltAry, itcp, writeFile, tid)
                                RaiseEvent TaxiCall(data, callPhone, callDeviceType, callChannel, EnumVoiceCmdResult.成功, rslt, userID, emptyData, New Decimal(msp.MyRecLongtitude), New Decimal(msp.MyRecLatitude))
                            Else
                                SendAckCmd(EnumVoiceCmd.申请上传叫车语音确认, EnumVoiceCmdResult.失败_通道不存在, emptyData, itcp, writeFile, tid)
                                RaiseEvent TaxiCall(data, "", EnumAccessDeviceType.转接器自动发送_语音, 0, EnumVoiceCmdResult.失败_通道不存在, 0, userID, emptyData, New Decimal(msp.MyRecLongtitude), New Decimal(msp.MyRecLatitude))
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.申请上传叫车语音确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                            RaiseEvent TaxiCall(data, "", EnumAccessDeviceType.转接器自动发送_语音, 0, EnumVoiceCmdResult.失败_用户不存在, 0, userID, emptyData, 0, 0)
                        End If
                    Case EnumVoiceCmd.上传叫车语音
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            If channelID = &HFF Then
                                '电话叫车命令
                                Dim pos As Integer = 0
                                ' The prefix is the same as in the upload request. Everything
                                ' after the phone digits is one voice chunk for the call named by
                                ' callID. For example, a 30-byte payload with an 11-digit phone
                                ' puts pos at 16 and gives a 14-byte chunk.
                                Dim callDeviceType As EnumAccessDeviceType = data(pos)
                                pos += 1
                                Dim callChannel As Byte = data(pos)
                                pos += 1
                                Dim callID As UInt16 = GetWordFromByte(data, pos)
                                pos += 2
                                Dim callPhoneNumLen As Byte = data(pos)
                                pos += 1
                                Dim callPhone As String = GetStringFromByteArray(data, callPhoneNumLen, pos)
                                If callPhone.Length = 0 Then
                                    SendAckCmd(EnumVoiceCmd.上传叫车语音确认, EnumVoiceCmdResult.失败_电话号码不能为空, emptyData, itcp, writeFile, tid)
                                    Return
                                End If
                                pos += callPhoneNumLen
                                Dim voiceData() As Byte = New Byte(data.Length - pos - 1) {}
                                System.Array.Copy(data, pos, voiceData, 0, voiceData.Length)
                                Dim cvc As ClassTaxiCallVoiceChannel = voiceUserID.GetCallVoice(callID)
                                If cvc IsNot Nothing Then
                                    callDeviceType = cvc.CallSrc
                                End If
                                ' The ack reports whether the user object accepted the chunk for
                                ' that call ID.
                                Dim rslt As Boolean = voiceUserID.AddCallVoice(callID, voiceData)
                                If rslt Then
                                    SendAckCmd(EnumVoiceCmd.上传叫车语音确认, EnumVoiceCmdResult.成功, emptyData, itcp, writeFile, tid)
                                Else
                                    SendAckCmd(EnumVoiceCmd.上传叫车语音确认, EnumVoiceCmdResult.失败, emptyData, itcp, writeFile, tid)
                                End If
                            Else
                                SendAckCmd(EnumVoiceCmd.上传叫车语音确认, EnumVoiceCmdResult.失败_通道不存在, emptyData, itcp, writeFile, tid)
                            End If

                        Else
                            SendAckCmd(EnumVoiceCmd.上传叫车语音确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.结束上传叫车语音
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            If channelID = &HFF Then
                                '电话叫车命令
                                Dim pos As Integer = 0
                                ' The prefix is the same as in the upload request. No voice
                                ' follows the phone digits; the whole payload is handed on
                                ' unchanged to the forwarding calls.
                                Dim callDeviceType As EnumAccessDeviceType = data(pos)
                                pos += 1
                                Dim callChannel As Byte = data(pos)
                                pos += 1
                                Dim callID As UInt16 = GetWordFromByte(data, pos)
                                pos += 2
                                Dim callPhoneNumLen As Byte = data(pos)
                                pos += 1
                                Dim callPhone As String = GetStringFromByteArray(data, callPhoneNumLen, pos)
                                If callPhone.Length = 0 Then
                                    SendAckCmd(EnumVoiceCmd.结束上传叫车语音确认, EnumVoiceCmdResult.失败_电话号码不能为空, emptyData, itcp, writeFile, tid)
                                    Return
                                End If
                                pos += callPhoneNumLen

                                Dim cvc As ClassTaxiCallVoiceChannel = voiceUserID.GetCallVoice(callID)
                                If cvc IsNot Nothing Then
                                    callDeviceType = cvc.CallSrc
                                End If
                                ' The blacklist is checked only when the upload ends. A
                                ' blacklisted number gets 失败_叫车电话已禁止, and its voice is not
                                ' forwarded.
                                Dim blackPhone As ClassTaxiCallPhoneBlack = blackPhoneHash.Item(callPhone)



                                If blackPhone Is Nothing Then
                                    ' 成功_正在转发语音中 is acked before forwarding starts, so the
                                    ' terminal gets an answer even if forwarding fails later.
                                    SendAckCmd(EnumVoiceCmd.结束上传叫车语音确认, EnumVoiceCmdResult.成功_正在转发语音中, emptyData, itcp, writeFile, tid)

                                    ' BatchEndUpLoadVoice decides whether this call may be pushed
                                    ' now. Only then is the TaxiCallVoiceRcvEnd relay attached,
                                    ' once, and the first chunk sent by BatchFirstVoice. Voice
                                    ' calls pass -1 as database serial and zero coordinates,
                                    ' whereas BatchNonVoiceCall passes the order's serial and
                                    ' departure position.
                                    Dim needAckTaxiCallFailResult As Boolean = voiceUserID.BatchEndUpLoadVoice(writeFile, callID, tid, channelID, data, isSingleTest, emptyData, itcp, voiceSendCache, callPhone, callDeviceType, callChannel, -1, 0, 0, taxiCompanyInfoManager)
                                    If needAckTaxiCallFailResult Then

                                        RemoveHandler voiceUserID.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent
                                        AddHandler voiceUserID.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent
                                        voiceUserID.BatchFirstVoice(writeFile, callID, tid, channelID, data, isSingleTest, emptyData, itcp, voiceSendCache, callPhone, callDeviceType, callChannel, -1, 0, 0, taxiCompanyInfoManager)

                                    End If
                                Else
                                    SendAckCmd(EnumVoiceCmd.结束上传叫车语音确认, EnumVoiceCmdResult.失败_叫车电话已禁止, emptyData, itcp, writeFile, tid)
                                End If

                            Else
                                SendAckCmd(EnumVoiceCmd.结束上传叫车语音确认, EnumVoiceCmdResult.失败_通道不存在, emptyData, itcp, writeFile, tid)
                            End If

                        Else
                            SendAckCmd(EnumVoiceCmd.结束上传叫车语音确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If
                    Case EnumVoiceCmd.叫车语音下发
                        ' This is a terminal's ack of a pushed voice chunk. The pending entry is
                        ' removed from voiceSendCache before the user lookup, so it is cleared
                        ' even for an unknown user. Payload: call type, 2-byte call index, source
                        ' call channel; the user object then sends the next chunk.
                        voiceSendCache.Remove(EnumVoiceCmd.叫车语音下发, tid)
                        Dim userObj As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If userObj IsNot Nothing Then
                            Dim pos As Integer = 0
                            Dim callType As Byte = data(pos)
                            pos += 1
                            Dim index As UInt16 = GetWordFromByte(data, pos)
                            pos += 2
                            Dim srcCallChannel As Byte = data(pos)

                            pos += 1
                            userObj.BatchSendNextVoice(writeFile, index, tid, channelID, data, isSingleTest, emptyData, itcp, srcCallChannel, callType)
                        Else
                            SendAckCmd(EnumVoiceCmd.叫车语音下发, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)
                        End If

                    Case EnumVoiceCmd.非语音叫车下发
                        ' A text call is pushed in one piece, so its ack only clears the cache
                        ' entry, with no follow-up and no reply.
                        voiceSendCache.Remove(EnumVoiceCmd.非语音叫车下发, tid)
                    Case EnumVoiceCmd.就近调度

                    Case EnumVoiceCmd.司机抢单

                        ' Grab payload: 2-byte call index, longitude and latitude as 4-byte
                        ' integers in 1/100000 degree, navigation flag, then an optional
                        ' length-prefixed string and an optional source byte. The navigation flag
                        ' later decides whether the success handler looks up the driver's address.
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim ind As Integer = 0
                            Dim callIndex As UInt16 = GetWordFromByte(data, ind)
                            ind = ind + 2
                            Dim lng As Double = GetDWordFromByte(data, ind)
                            lng = lng / 100000
                            ind += 4
                            Dim lat As Double = GetDWordFromByte(data, ind)
                            lat = lat / 100000
                            ind += 4

                            Dim isNav As Boolean = Not (data(ind) = 0)
                            ind += 1
                            Dim callsrc As EnumAccessDeviceType = EnumAccessDeviceType.转接器自动发送_语音
                            ' The optional tail is parsed inside its own Try. A truncated tail
                            ' therefore keeps the default source 转接器自动发送_语音 and the grab still
                            ' proceeds.
                            Try
                                If data.Length > ind Then
                                    Dim swLen As Integer = data(ind)
                                    ind += 1
                                    Dim sw As String = GetStringFromByteArray(data, swLen, ind)
                                    ind += swLen

                                    If data.Length > ind Then
                                        callsrc = data(ind)
                                    End If
                                End If
                            Catch ex As Exception
                                My.Application.Log.WriteException(ex, TraceEventType.Critical, "classVoiceManager_司机抢单 ")
                            End Try
                            ' Voice sources go to BatchDriverAckVoice with forceAck False; text,
                            ' web, WeChat and booking sources go to BatchDriverAckNoneVoice. Any
                            ' other source value gets no ack at all.
                            Select Case callsrc
                                Case EnumAccessDeviceType.电召服务, EnumAccessDeviceType.电话拼车, EnumAccessDeviceType.转接器自动发送_语音
                                    BatchDriverAckVoice(callIndex, writeFile, voiceUserID, tid, userID, data, dbStr, _
                                                       callsrc, emptyData, lng, lat, itcp, smsPwd, smsCustomerID, smsUserName, _
                                                       isSingleTest, isNav, gaoDeKey, False, smsProvider)
                                Case EnumAccessDeviceType.Web, EnumAccessDeviceType.微信叫车, _
                              EnumAccessDeviceType.预约叫车, EnumAccessDeviceType.转接器自动发送_文本_预约叫车
                                    BatchDriverAckNoneVoice(callIndex, writeFile, voiceUserID, tid, userID, data, dbStr, _
                                                       callsrc, emptyData, lng, lat, itcp, smsPwd, smsCustomerID, smsUserName, _
                                                       isSingleTest, isNav, gaoDeKey, smsProvider)
                            End Select

                        Else
                            SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)

                            ' The host learns of the unknown user through SendTaxiCallSms with
                            ' blank fields and source 未知.
                            RaiseEvent SendTaxiCallSms(data, "", tid, "", "", "", "", EnumVoiceCmdResult.失败_用户不存在, 0, userID, "", EnumAccessDeviceType.未知, 0, 0)

                        End If
                    Case EnumVoiceCmd.转接器自动发送_文本_司机抢单
                        ' Payload, parsing and routing are identical to 司机抢单. The only difference
                        ' is that voice-source grabs pass forceAck True to BatchDriverAckVoice.
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim ind As Integer = 0
                            Dim callIndex As UInt16 = GetWordFromByte(data, ind)
                            ind = ind + 2
                            Dim lng As Double = GetDWordFromByte(data, ind)
                            lng = lng / 100000
                            ind += 4
                            Dim lat As Double = GetDWordFromByte(data, ind)
                            lat = lat / 100000
                            ind += 4

                            Dim isNav As Boolean = Not (data(ind) = 0)
                            ind += 1
                            Dim callsrc As EnumAccessDeviceType = EnumAccessDeviceType.转接器自动发送_语音
                            Try
                                If data.Length > ind Then
                                    Dim swLen As Integer = data(ind)
                                    ind += 1
                                    Dim sw As String = GetStringFromByteArray(data, swLen, ind)
                                    ind += swLen

                                    If data.Length > ind Then
                                        callsrc = data(ind)
                                    End If
                                End If
                            Catch ex As Exception
                                My.Application.Log.WriteException(ex, TraceEventType.Critical, "classVoiceManager_司机抢单 ")
                            End Try
                            Select Case callsrc
                                Case EnumAccessDeviceType.电召服务, EnumAccessDeviceType.电话拼车, EnumAccessDeviceType.转接器自动发送_语音
                                    BatchDriverAckVoice(callIndex, writeFile, voiceUserID, tid, userID, data, dbStr, _
                                                       callsrc, emptyData, lng, lat, itcp, smsPwd, smsCustomerID, smsUserName, _
                                                       isSingleTest, isNav, gaoDeKey, True, smsProvider)
                                Case EnumAccessDeviceType.Web, EnumAccessDeviceType.微信叫车, _
                               EnumAccessDeviceType.预约叫车, EnumAccessDeviceType.转接器自动发送_文本_预约叫车
                                    BatchDriverAckNoneVoice(callIndex, writeFile, voiceUserID, tid, userID, data, dbStr, _
                                                       callsrc, emptyData, lng, lat, itcp, smsPwd, smsCustomerID, smsUserName, _
                                                       isSingleTest, isNav, gaoDeKey, smsProvider)
                            End Select

                        Else
                            SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_用户不存在, emptyData, itcp, writeFile, tid)

                            RaiseEvent SendTaxiCallSms(data, "", tid, "", "", "", "", EnumVoiceCmdResult.失败_用户不存在, 0, userID, "", EnumAccessDeviceType.未知, 0, 0)

                        End If

                    Case EnumVoiceCmd.拼车人数_完成上报, EnumVoiceCmd.拼车人数_取消上报

                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim ofs As Integer = 0
                            ' data(0) is the new rider count and data(1) the invalid count. The
                            ' ack is 成功 whenever the user exists.
                            Dim pincheNewCount As Integer = data(ofs)
                            ofs += 1
                            Dim pincheInvalidCount As Integer = data(ofs)
                            voiceUserID.BatchPinCheUpdate(tid, pincheNewCount, pincheInvalidCount, 0, 0)
                            SendAckCmd(EnumVoiceCmd.拼车人数_完成上报应答, EnumVoiceCmdResult.成功, emptyData, itcp, writeFile, tid)
                        Else
                            SendAckCmd(EnumVoiceCmd.拼车人数_完成上报应答, EnumVoiceCmdResult.失败, emptyData, itcp, writeFile, tid)

                        End If
                    Case EnumVoiceCmd.拼车状态请求
                        Dim sb As New StringBuilder()
                        sb.AppendFormat("拼车状态请求{0}", BitConverter.ToString(recBytes))
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim ind As Integer = 0
                            ' Payload: request command, longitude and latitude as 1/100000-degree
                            ' integers, GPS validity byte.
                            Dim requestCmd As EnumTaxiPinCheRequestCmd = CType(data(ind), EnumTaxiPinCheRequestCmd)
                            ind += 1
                            Dim lng As Decimal = CType(GetDWordFromByte(data, ind) / 100000.0, Decimal)
                            ind += 4
                            Dim lat As Decimal = CType(GetDWordFromByte(data, ind) / 100000.0, Decimal)
                            ind += 4
                            Dim isValide As EnumIsValideGps = CType(data(ind), EnumIsValideGps)
                            sb.AppendLine(String.Format("requestCmd:{0}, lng:{1}, lat:{2}, isValide:{3}", requestCmd, lng, lat, isValide))
                            ' Only a 高精度 fix is accepted. BatchPinCheRequest returns an
                            ' EnumTaxiCallAckResult, which is cast by numeric value into the
                            ' EnumVoiceCmdResult sent in the ack.
                            If isValide = EnumIsValideGps.高精度 Then
                                Dim ackResult As EnumTaxiCallAckResult = voiceUserID.BatchPinCheRequest(tid, lng, lat, requestCmd, sb)
                                SendAckCmd(EnumVoiceCmd.拼车状态请求应答, CType(ackResult, EnumVoiceCmdResult), emptyData, itcp, writeFile, tid)
                                sb.AppendLine("定位有效，拼车成功")
                            Else
                                SendAckCmd(EnumVoiceCmd.拼车状态请求应答, EnumVoiceCmdResult.失败, emptyData, itcp, writeFile, tid)
                                sb.AppendLine("定位无效，拼车失败")
                            End If
                        Else
                            SendAckCmd(EnumVoiceCmd.拼车状态请求应答, EnumVoiceCmdResult.失败, emptyData, itcp, writeFile, tid)
                            sb.AppendLine("未找到用户所在的大组")
                        End If
                        My.Application.Log.WriteEntry(sb.ToString)
                    Case EnumVoiceCmd.人工派单消息转发
                        Dim voiceUserID As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                        If voiceUserID IsNot Nothing Then
                            Dim ofs As Integer = 0
                            ' One length byte, then that many ASCII bytes. The message is raised
                            ' with the terminal ID only for a known user, while the ack is 成功
                            ' either way.
                            Dim strLen As Byte = data(ofs)
                            ofs += 1
                            Dim msg As String = System.Text.Encoding.ASCII.GetString(data, ofs, CInt(strLen))
                            RaiseEvent NeedSendCallPhoneToMobile(data, msg, tid)
                        End If
                        SendAckCmd(EnumVoiceCmd.人工派单消息转发确认, EnumVoiceCmdResult.成功, emptyData, itcp, writeFile, tid)
                End Select

            Catch ex As Exception
                ' Any exception inside a branch is logged with the command, IDs, payload and whole
                ' frame in hex. The terminal gets no ack in that case.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, String.Format("BatchRecEntirePacket接收错误,ex.Message:{0}, userID:{1}, channelID:{2}, tid:{3}, data:{4}, cmd:{5}, ex.StackTrace:{6},recBytes:{7}", ex.Message, userID, channelID, tid, BitConverter.ToString(data), cmd, ex.StackTrace, BitConverter.ToString(recBytes)))

            End Try
        End Sub


        ''' <summary>
        ''' SMS template from the constructor. It is passed to String.Format with seven arguments in
        ''' both success handlers.
        ''' </summary>
        Dim _callSmsModel As String = ""
        ''' <summary>
        ''' Log switch from the constructor. The grab handlers and SendPincheCancelCmd use it
        ''' because they receive no writeFile argument of their own.
        ''' </summary>
        Dim _isWriteFileLog As Boolean = False
        Public Sub SendPincheCancelCmd(ByVal userID As String, ByVal dstTid As String, ByVal callID As Integer)
            ' Sends a car-pool cancel to one terminal of the user. An ID shorter than 20
            ' characters is left-padded with zeros to the 20-digit width read from frames; for
            ' example, "12345" becomes fifteen zeros followed by 12345. The call ID travels as two
            ' bytes.
            Try
                Dim sb As New StringBuilder
                sb.AppendFormat("收到拼车取消命令,userID:{0}, dstTid:{1}, callID:{2}", userID, dstTid, callID)
                Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                If cvu IsNot Nothing Then
                    '发命令
                    If dstTid.Length < 20 Then
                        dstTid = StrDup(20 - dstTid.Length, "0") & dstTid
                    End If
                    Dim dataB As Byte() = ConvertShortToArray(callID)
                    sb.AppendFormat("找到,发送")
                    cvu.SendVoiceMsgToSingle(dstTid, dataB, False, _isWriteFileLog, EnumVoiceCmd.TITCPSendPincheCancel, EnumVoiceCmdResult.成功, sb)
                Else
                    sb.AppendFormat("没有找到")
                End If
                My.Application.Log.WriteEntry(sb.ToString)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendPincheCancelCmd")
            End Try


        End Sub

        ''' <summary>
        ''' Reloads the user's zone and terminal data using databaseStr. Unknown users are ignored
        ''' and errors are only logged.
        ''' </summary>
        Public Sub ReinitZonesByCompanyId(ByVal userID As String)
            Try
                Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(userID)
                If cvu IsNot Nothing Then
                    cvu.ReinitZonesTerminals(databaseStr)

                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReinitZonesByCompanyId")
            End Try
        End Sub


        ''' <param name="dbStr"></param>
        ''' <param name="callID"></param>
        ''' <param name="companyID"></param>
        ''' <param name="callPhone"></param>
        ''' <param name="tcmSn">用于日志，无其他作用</param>
        ''' <param name="bSrc">用于日志，无其他作用</param>
        Private Function EndTaxiDriverHttp(ByVal dbStr As String, ByVal callID As UInt16, _
                                           ByVal companyID As String, ByVal callPhone As String, _
                                           ByVal callSrc As EnumAccessDeviceType, ByVal tcmSn As Integer, _
                                           ByVal voiceUserId As ClassTaxiVoiceUserID, ByVal bSrc As String) As EnumTaxiCallAckResult
            ' Checks whether the passenger cancelled the order matching this call ID and phone. If
            ' so, it stores a driver-ack record with blank driver fields and zero position,
            ' removes the call from the user, and returns 用户取消订单. Every other outcome returns
            ' 已应答_成功确认, which callers treat as permission to continue.
            Try
                ' The connection is opened per call and closed by Using, including when an
                ' exception leaves the block.
                Using dbCon As SqlConnection = New SqlConnection(dbStr)
                    dbCon.Open()

                    ' The order is matched on call index plus caller phone. BatchNonVoiceCall
                    ' writes the index onto the order row before calling here so that this lookup
                    ' can succeed.
                    Dim tcm As ClassTaxiCallMsg = taxiCallMsgManager.GetClassByCallIDCallPhone(dbCon, callID, callPhone)
                    If tcm IsNot Nothing Then
                        If tcm.isAcked = EnumTaxiCallAckResult.用户取消订单 Then
                            Dim tda As ClassTaxiDriverAckInfo = New ClassTaxiDriverAckInfo
                            With tda
                                .ackDriverPhone = ""
                                .ackTid = ""
                                .ackVno = ""
                                .callId = callID
                                .companyID = companyID
                                .createDate = Now
                                .callPhoneNum = callPhone
                                .callSrc = callSrc
                                .ackLat = 0
                                .ackLng = 0


                            End With
                            taxiDriverAckInfoManager.Insert(dbCon, tda)

                            voiceUserId.RemoveCallVoice(callID)
                            My.Application.Log.WriteEntry(String.Format("处理用户取消叫车，srcIndex:{0}, callID:{1}, companyID:{2}, callPhone:{3}, callSrc:{4}, sn:{5},bsrc:{6}", callID, callID, companyID, callPhone, callSrc, tcmSn, bSrc))
                            Return EnumTaxiCallAckResult.用户取消订单
                        End If
                    Else
                        My.Application.Log.WriteEntry(String.Format("处理用户取消叫车，未找到CallID、callPhone决定的订单，srcIndex:{0}, callID:{1}, companyID:{2}, callPhone:{3}, callSrc:{4}, sn:{5},bsrc:{6}", callID, callID, companyID, callPhone, callSrc, tcmSn, bSrc))
                    End If

                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "EndTaxiDriverHttp" & ex.StackTrace)

            End Try

            Return EnumTaxiCallAckResult.已应答_成功确认
        End Function
        ''' <summary>
        ''' 处理未已语音形式存在的叫车信息,包括从web接收的叫车信息、接收的从其他转发过来的叫车信息
        ''' </summary>
        Public Sub BatchTaxiCallMsgTmpAdd(ByVal tcmList As List(Of ClassTaxiCallMsg), ByVal writeFile As Boolean, ByVal isSingleTest As Boolean)
            '用户首先在zipcode表中读取该地址对应的zipcode信息
            '然后根据zipcode在taxicompanyinfo表中读取对应的taxicompanysn
            '根据zipcode在voiceServerInfo表中读取对应的voiceserver的ip和端口
            '向对应的voiceserver发送上传语音
            Try
                ' Only rows marked 添加 are dispatched, each through BatchTaxiCallMsgTmpAddSingle,
                ' and its return value is not used. An exception ends the loop, so later rows in
                ' the list are not handled.
                My.Application.Log.WriteEntry(String.Format("测试文本叫车 BatchTaxiCallMsgTmpAdd"))
                For Each tcm As ClassTaxiCallMsg In tcmList
                    If tcm.oprState <> EnumDatabaseOprState.添加 Then
                        Continue For
                    End If
                    Dim result As Boolean = BatchTaxiCallMsgTmpAddSingle(tcm, writeFile, isSingleTest)
                Next
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchTaxiCallMsgTmpAdd" & ex.StackTrace)
            End Try


        End Sub
        ''' <summary>
        ''' 判断号码是否在禁发电话名单中
        ''' </summary>
        ''' <param name="phoneNum"></param>
        Public Function IsBlackPhone(ByVal phoneNum As String) As Boolean
            ' Only membership counts; the stored ClassTaxiCallPhoneBlack is not inspected.
            Dim bp As ClassTaxiCallPhoneBlack = blackPhoneHash.Item(phoneNum)
            If bp Is Nothing Then
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' 获取可以提供出租车服务的企业列表
        ''' </summary>
        ''' <param name="depAddr"></param>
        ''' <param name="dstAddr"></param>
        Public Function GetCompanyListByDepaddr(ByVal depAddr As String, ByVal dstAddr As String, ByVal phoneNum As String, ByVal depLng As Decimal, ByVal depLat As Decimal) As List(Of ClassTaxiCompanyInfo)
            ' Chooses companies whose configured address contains the region name of the departure
            ' zip code. Only when none match is the city name tried. The list is empty when no zip
            ' code or company matches, or on error.
            Dim result As New List(Of ClassTaxiCompanyInfo)
            Try
                Dim serverZipCode As ClassZipCode = Me.zipCodeManager.GetServerZipCode(depAddr)

                If serverZipCode IsNot Nothing Then

                    Dim al As List(Of ClassTaxiCompanyInfo) = taxiCompanyInfoManager.GetCompanyInfoList
                    Dim isFind As Boolean = False
                    For Each ci As ClassTaxiCompanyInfo In al
                        If ci.addr.Contains(serverZipCode.regionName) Then
                            result.Add(ci)
                            depAddr = ModulePublicFunction.GetCompactAddr(depAddr, serverZipCode.regionName)
                            dstAddr = ModulePublicFunction.GetCompactAddr(dstAddr, serverZipCode.regionName)
                            isFind = True
                        End If
                    Next
                    If Not isFind Then
                        For Each ci As ClassTaxiCompanyInfo In al
                            If ci.addr.Contains(serverZipCode.cityName) Then
                                result.Add(ci)
                                depAddr = ModulePublicFunction.GetCompactAddr(depAddr, serverZipCode.regionName)
                                dstAddr = ModulePublicFunction.GetCompactAddr(dstAddr, serverZipCode.regionName)
                                isFind = True
                            End If
                        Next
                    End If

                    If Not isFind Then
                        My.Application.Log.WriteEntry(String.Format("{0}在系统中没有找到对应的邮编2,depLng:{1}, depLat:{2}, phoneNum:{3}", depAddr, depLng, depLat, phoneNum))
                        Return result
                    End If
                Else
                    My.Application.Log.WriteEntry(String.Format("{0}在系统中没有找到对应的邮编1,depLng:{1}, depLat:{2}, phoneNum:{3}", depAddr, depLng, depLat, phoneNum))
                    Return result
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCompanyListByDepaddr" & ex.StackTrace)
            End Try

            Return result
        End Function
        ''' <summary>
        '''把一个叫车信息发送给相关的企发表，该企发包括叫车信息中的经纬度以及地址附近的所有企业
        ''' </summary>
        ''' <param name="tcm"></param>
        Public Function BatchTaxiCallMsgTmpAddSingle(ByVal tcm As ClassTaxiCallMsg, ByVal writeFile As Boolean, ByVal isSingleTest As Boolean) As Boolean
            ' result is never assigned. The method therefore returns False after dispatch, for a
            ' blacklisted phone and on error, and True only on the two no-match paths.
            Dim result As Boolean

            Try
                Dim phoneNum As String = tcm.callPhone
                Dim bp As ClassTaxiCallPhoneBlack = blackPhoneHash.Item(phoneNum)
                My.Application.Log.WriteEntry(String.Format("dd判断{0}是不是禁用叫车电话，禁用列表数量:{1},tcm:{2}", phoneNum, blackPhoneHash.Count, tcm.ToString))
                ' A blacklisted number is only logged and is not dispatched to any company.
                If bp Is Nothing Then
                    My.Application.Log.WriteEntry(String.Format("dd判断{0}不是禁用叫车电话", phoneNum))

                    Dim clStrings As List(Of ClassTaxiCompanyInfo) = New List(Of ClassTaxiCompanyInfo)


                    ' Company selection uses the same region-then-city search as
                    ' GetCompanyListByDepaddr, and both addresses are shortened by the zip code's
                    ' region name.
                    Dim serverZipCode As ClassZipCode = Me.zipCodeManager.GetServerZipCode(tcm.depAddr)

                    If serverZipCode IsNot Nothing Then
                        Dim depAddr As String = tcm.depAddr
                        Dim dstAddr As String = tcm.destAddr
                        Dim al As List(Of ClassTaxiCompanyInfo) = taxiCompanyInfoManager.GetCompanyInfoList
                        Dim isFind As Boolean = False
                        For Each ci As ClassTaxiCompanyInfo In al
                            If ci.addr.Contains(serverZipCode.regionName) Then
                                clStrings.Add(ci)
                                depAddr = ModulePublicFunction.GetCompactAddr(depAddr, serverZipCode.regionName)
                                dstAddr = ModulePublicFunction.GetCompactAddr(dstAddr, serverZipCode.regionName)
                                isFind = True
                            End If
                        Next
                        If Not isFind Then
                            For Each ci As ClassTaxiCompanyInfo In al
                                If ci.addr.Contains(serverZipCode.cityName) Then
                                    clStrings.Add(ci)
                                    depAddr = ModulePublicFunction.GetCompactAddr(depAddr, serverZipCode.regionName)
                                    dstAddr = ModulePublicFunction.GetCompactAddr(dstAddr, serverZipCode.regionName)
                                    isFind = True
                                End If
                            Next
                        End If

                        If Not isFind Then
                            My.Application.Log.WriteEntry(String.Format("dd{0}在系统中没有找到对应的邮编2,depLng:{1}, depLat:{2}, phoneNum:{3}", tcm.depAddr, tcm.depLng, tcm.depLat, phoneNum))
                            ' With no matching company, the thread waits three seconds and then
                            ' writes -2 as the call index of the order row identified by tcm.sn.
                            System.Threading.Thread.Sleep(3000)

                            Dim updateCount As Integer = taxiCallMsgManager.Update(databaseStr, -2, tcm.sn, depAddr)
                            Return True
                        End If


                        ' Companies are tried in list order until one returns 已应答_成功确认. Queued,
                        ' not-logged-in, cancelled or failed results all move on to the next
                        ' company.
                        For Each cli As ClassTaxiCompanyInfo In clStrings
                            Dim callResult As EnumTaxiCallAckResult = BatchNonVoiceCall(cli, tcm, phoneNum, depAddr, dstAddr, writeFile, isSingleTest, True, "BatchTaxiCallMsgTmpAddSingle")
                            My.Application.Log.WriteEntry(String.Format("BatchTaxiCallMsgTmpAddSingle处理叫车companyID:{0}, phoneNum:{1}, depAddr:{2}, dstAddr:{3} ", cli.companyID, phoneNum, depAddr, dstAddr))
                            If callResult = EnumTaxiCallAckResult.已应答_成功确认 Then
                                Exit For
                            End If
                        Next


                    Else
                        My.Application.Log.WriteEntry(String.Format("{0}在系统中没有找到对应的邮编1,depLng:{1}, depLat:{2}, phoneNum:{3}", tcm.depAddr, tcm.depLng, tcm.depLat, phoneNum))
                        Return True
                    End If
                Else
                    My.Application.Log.WriteEntry(String.Format("判断{0}是禁用叫车电话", phoneNum))
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchTaxiCallMsgTmpAddSingle" & ex.StackTrace)

            End Try
            Return result
        End Function
        ''' <param name="companyInfo"></param>
        ''' <param name="tcm"></param>
        ''' <param name="phoneNum"></param>
        ''' <param name="depAddr"></param>
        ''' <param name="dstAddr"></param>
        Public Function BatchNonVoiceCall(ByVal companyInfo As ClassTaxiCompanyInfo, ByVal tcm As ClassTaxiCallMsg, _
                                          ByVal phoneNum As String, _
                                          ByVal depAddr As String, _
                                          ByVal dstAddr As String, ByVal writeFile As Boolean, ByVal isSingleTest As Boolean, _
                                          ByVal isEnableSleep As Boolean, ByVal src As String) As EnumTaxiCallAckResult
            ' Turns a stored text order into a call on one company's user, pushed the same way as
            ' voice. Steps, in order: allocate a call index, build the text, write the index onto
            ' the order row, check for a passenger cancel, then let BatchEndUpLoadVoice decide
            ' between sending now and waiting in the queue.
            Try

                Dim sb As New StringBuilder

                sb.AppendLine(String.Format("找到对应的企业信息，depAddr:{0}, depLng:{1}, depLat:{2}, phoneNum:{3},companyID:{4},src:{5}", depAddr, tcm.depLng, tcm.depLat, phoneNum, companyInfo.companyID, src))
                ' voiceHash is keyed by the company ID. A company without an online user ends with
                ' 失败_在语音表中没有企业对应的登陆信息.
                Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(companyInfo.companyID)
                Dim depZipCode As ClassZipCode = Nothing
                depZipCode = Me.zipCodeManager.GetServerZipCode(depAddr)
                If depZipCode IsNot Nothing Then
                    ' The departure address is shortened only when the zip code manager recognises
                    ' it.
                    depAddr = Me.zipCodeManager.CompactAddrXian(depAddr)

                End If

                sb.AppendLine("配置信息：" & companyInfo.addr)
                sb.AppendLine("起始地：" & depAddr)
                ' The company's configured address text is removed from the departure address, so
                ' the driver sees only the part after it.
                depAddr = depAddr.Replace(companyInfo.addr, "")
                sb.AppendLine("起始地：" & depAddr)
                If cvu IsNot Nothing Then
                    ' Allocates a new call index with channel 0 and sort value -1. That sort value
                    ' is the same one a phone upload uses when no sort byte is sent.
                    Dim index As UInt16 = cvu.AddCallVoice(phoneNum, tcm.callSrc, 0, cvu.UserId, -1)

                    ' The caller's phone number is used as terminal ID, and 255 as channel, the
                    ' same 0xFF value that marks phone-call frames in BatchRecEntirePacket.
                    Dim tid As String = phoneNum
                    Dim channel As Byte = 255
                    Dim callData() As Byte = New Byte(0) {}
                    System.Array.Resize(callData, 0)

                    Dim callChannel As Byte = 0
                    Dim callCString As String = ""
                    With tcm
                        ' The text is comma-separated: call type, optional booking time, 从 plus
                        ' departure, 到, destination, optional content. For example, a booking
                        ' yields 预约叫车, then 预约日期: with the formatted time, then 从A,到,B, with an
                        ' empty last field when there is no content.
                        callCString = String.Format("{0},{3},从{1},到,{2},{4}", .callType, depAddr, dstAddr, IIf(.callType = EnumTaxiCallType.预约叫车, "预约日期:" & .yuYueDate.ToString("MM月dd日 HH时mm分"), ""), IIf(.callContent.Length > 0, "叫车内容:" & .callContent, ""))

                    End With
                    sb.AppendLine(String.Format("生成叫车信息{0}", callCString))

                    ' With isEnableSleep set, the thread blocks three seconds before the database
                    ' update.
                    If isEnableSleep Then
                        Thread.Sleep(3000)
                    End If
                    ' Stores the new call index on the order row. This must come before
                    ' EndTaxiDriverHttp, which finds the order by this index and the caller phone.
                    Dim updateCount As Integer = taxiCallMsgManager.Update(databaseStr, index, tcm.sn, depAddr)

                    sb.AppendLine(String.Format("taxiCallMsgManager update,影响个数:{0},callId:{1}, phoneNum:{2}, callChannel:{3}, result:{4}, companyID:{5},dbsn:{6}", updateCount, index, phoneNum, 255, 0, companyInfo.companyID, tcm.sn))
                    Dim sendData() As Byte
                    Dim callCBytes As Byte() = ConvertStringToArray(callCString)
                    ' Payload: source (1), call index (2), text length (2), text. The total is 5
                    ' bytes plus the text, so 40 text bytes give a 45-byte payload.
                    ReDim sendData(0 + 1 + 2 + 2 + callCBytes.Length - 1)

                    Dim ind As Integer = 0
                    sendData(ind) = CType(tcm.callSrc, Byte)
                    ind += 1
                    Dim fourByte As Byte() = ConvertShortToArray(index)

                    System.Array.Copy(fourByte, 0, sendData, ind, fourByte.Length)
                    ind += 2

                    fourByte = ConvertShortToArray(callCBytes.Length)

                    System.Array.Copy(fourByte, 0, sendData, ind, fourByte.Length)

                    ind += 2


                    System.Array.Copy(callCBytes, 0, sendData, ind, callCBytes.Length)


                    ' A cancelled order stops here and its result is returned before anything is
                    ' pushed to terminals.
                    Dim callChannelResult As EnumTaxiCallAckResult = EndTaxiDriverHttp(databaseStr, index, companyInfo.companyID, tcm.callPhone, tcm.callSrc, tcm.sn, cvu, "BatchNonVoiceCall")
                    If callChannelResult <> EnumTaxiCallAckResult.已应答_成功确认 Then
                        My.Application.Log.WriteEntry(sb.ToString)
                        Return callChannelResult
                    End If


                    ' No TITCP is passed, because this call does not arrive on a terminal
                    ' connection. The order's serial and departure position go with it.
                    Dim allowSendVoiceData As Boolean = cvu.BatchEndUpLoadVoice(writeFile, index, tid, channel, sendData, isSingleTest, callData, Nothing, voiceSendCache, phoneNum, tcm.callSrc, callChannel, tcm.sn, tcm.depLng, tcm.depLat, taxiCompanyInfoManager)
                    sb.AppendLine(String.Format("收到下发文本叫车,userID:{0}, channelID:{1}, callSrc:{2}, callChannel:{3}, srcIndex:{4}, phonenum:{5},isAllowSendVoiceData:{6}", cvu.UserId, channel, tcm.callSrc, callChannel, index, phoneNum, allowSendVoiceData))

                    ' Only an allowed push attaches the TaxiCallVoiceRcvEnd relay, once, and sends
                    ' the text through BatchFirstVoice.
                    If allowSendVoiceData Then

                        sb.AppendLine(String.Format("允许下发文本叫车"))
                        RemoveHandler cvu.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent

                        AddHandler cvu.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent
                        cvu.BatchFirstVoice(writeFile, index, tid, channel, sendData, isSingleTest, callData, Nothing, voiceSendCache, phoneNum, tcm.callSrc, callChannel, tcm.sn, tcm.depLng, tcm.depLat, taxiCompanyInfoManager)

                    Else
                        sb.AppendLine(String.Format("不准下发文本叫车，可能在缓存"))
                        My.Application.Log.WriteEntry(sb.ToString)
                        ' BatchTaxiCallMsgTmpAddSingle treats 正在排队下发 like any other non-success
                        ' result and moves on to the next company.
                        Return EnumTaxiCallAckResult.正在排队下发
                    End If


                    My.Application.Log.WriteEntry(sb.ToString)
                    Return EnumTaxiCallAckResult.已应答_成功确认
                Else
                    sb.AppendLine(String.Format("但是，在语音表中没有企业对应的登陆信息,companyID:{0}", companyInfo.companyID))
                    My.Application.Log.WriteEntry(sb.ToString)
                    Return EnumTaxiCallAckResult.失败_在语音表中没有企业对应的登陆信息


                End If

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchNonVoiceCall" & ex.StackTrace)
            End Try

            Return EnumTaxiCallAckResult.未知_失败
        End Function
        ''' <summary>
        ''' Builds and pushes exactly like BatchNonVoiceCall, with three differences. isEnableSleep
        ''' is ignored and there is no wait. There is no passenger-cancel check. All notes go into
        ''' the caller's StringBuilder, which is not written to the log here.
        ''' </summary>
        Public Function BatchNonVoiceCallWeiXin(ByVal companyInfo As ClassTaxiCompanyInfo, ByVal tcm As ClassTaxiCallMsg, _
                                         ByVal phoneNum As String, _
                                         ByVal depAddr As String, _
                                         ByVal dstAddr As String, ByVal writeFile As Boolean, ByVal isSingleTest As Boolean, _
                                         ByVal isEnableSleep As Boolean, ByVal src As String, ByVal sb As StringBuilder) As EnumTaxiCallAckResult
            Try

                sb.AppendLine(String.Format("找到对应的企业信息，depAddr:{0}, depLng:{1}, depLat:{2}, phoneNum:{3},companyID:{4},src:{5}", depAddr, tcm.depLng, tcm.depLat, phoneNum, companyInfo.companyID, src))
                Dim cvu As ClassTaxiVoiceUserID = voiceHash.Item(companyInfo.companyID)

                If cvu IsNot Nothing Then
                    Dim depZipCode As ClassZipCode = Me.zipCodeManager.GetServerZipCode(depAddr)
                    If depZipCode IsNot Nothing Then
                        depAddr = Me.zipCodeManager.CompactAddrXian(depAddr)

                    End If
                    sb.AppendLine("配置信息wx：" & companyInfo.addr)
                    sb.AppendLine("起始地wx：" & depAddr)
                    depAddr = depAddr.Replace(companyInfo.addr, "")
                    sb.AppendLine("起始地wx：" & depAddr)
                    ' The call index is allocated only after the user is found, so a company
                    ' without an online user consumes no index.
                    Dim index As UInt16 = cvu.AddCallVoice(phoneNum, tcm.callSrc, 0, cvu.UserId, -1)

                    Dim tid As String = phoneNum
                    Dim channel As Byte = 255
                    Dim callData() As Byte = New Byte(0) {}
                    System.Array.Resize(callData, 0)

                    Dim callChannel As Byte = 0
                    Dim callCString As String = ""
                    With tcm
                        callCString = String.Format("{0},{3},从{1},到,{2},{4}", .callType, depAddr, dstAddr, IIf(.callType = EnumTaxiCallType.预约叫车, "预约日期:" & .yuYueDate.ToString("MM月dd日 HH时mm分"), ""), IIf(.callContent.Length > 0, "叫车内容:" & .callContent, ""))

                    End With
                    sb.AppendLine(String.Format("生成叫车信息{0}", callCString))


                    ' The index is still written to the order row, but nothing in this method
                    ' reads it back afterwards.
                    Dim updateCount As Integer = taxiCallMsgManager.Update(databaseStr, index, tcm.sn, depAddr)

                    sb.AppendLine(String.Format("taxiCallMsgManager update,影响个数:{0},callId:{1}, phoneNum:{2}, callChannel:{3}, result:{4}, companyID:{5},dbsn:{6}", updateCount, index, phoneNum, 255, 0, companyInfo.companyID, tcm.sn))
                    Dim sendData() As Byte
                    Dim callCBytes As Byte() = ConvertStringToArray(callCString)
                    ' Payload layout and size are the same as in BatchNonVoiceCall: 5 header bytes
                    ' plus the text bytes.
                    ReDim sendData(0 + 1 + 2 + 2 + callCBytes.Length - 1)

                    Dim ind As Integer = 0
                    sendData(ind) = CType(tcm.callSrc, Byte)
                    ind += 1
                    Dim fourByte As Byte() = ConvertShortToArray(index)

                    System.Array.Copy(fourByte, 0, sendData, ind, fourByte.Length)
                    ind += 2

                    fourByte = ConvertShortToArray(callCBytes.Length)

                    System.Array.Copy(fourByte, 0, sendData, ind, fourByte.Length)

                    ind += 2


                    System.Array.Copy(callCBytes, 0, sendData, ind, callCBytes.Length)

                    Dim allowSendVoiceData As Boolean = cvu.BatchEndUpLoadVoice(writeFile, index, tid, channel, sendData, isSingleTest, callData, Nothing, voiceSendCache, phoneNum, tcm.callSrc, callChannel, tcm.sn, tcm.depLng, tcm.depLat, taxiCompanyInfoManager)
                    sb.AppendLine(String.Format("收到下发文本叫车,userID:{0}, channelID:{1}, callSrc:{2}, callChannel:{3}, srcIndex:{4}, phonenum:{5},isAllowSendVoiceData:{6}", cvu.UserId, channel, tcm.callSrc, callChannel, index, phoneNum, allowSendVoiceData))

                    If allowSendVoiceData Then

                        sb.AppendLine(String.Format("允许下发文本叫车"))
                        RemoveHandler cvu.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent

                        AddHandler cvu.TaxiCallVoiceRcvEnd, AddressOf TaxiCallVoiceRcvEndSubEvent
                        cvu.BatchFirstVoice(writeFile, index, tid, channel, sendData, isSingleTest, callData, Nothing, voiceSendCache, phoneNum, tcm.callSrc, callChannel, tcm.sn, tcm.depLng, tcm.depLat, taxiCompanyInfoManager)

                    Else
                        sb.AppendLine(String.Format("不准下发文本叫车，可能在缓存"))
                        Return EnumTaxiCallAckResult.正在排队下发
                    End If

                    Return EnumTaxiCallAckResult.已应答_成功确认
                Else
                    sb.AppendLine(String.Format("但是，在语音表中没有企业对应的登陆信息,companyID:{0}", companyInfo.companyID))

                    Return EnumTaxiCallAckResult.失败_在语音表中没有企业对应的登陆信息


                End If

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchNonVoiceCallWeiXin" & ex.StackTrace)
            End Try

            Return EnumTaxiCallAckResult.未知_失败
        End Function


        ''' <summary>
        ''' Produces a text dump per online user: ID, company name from the company cache only,
        ''' channel details and position count. The total position count is placed in front. Errors
        ''' give an empty string.
        ''' </summary>
        Public Function GetDetailsInfo() As String
            Try
                Dim sum As Integer = 0
                Dim sb As New StringBuilder
                For Each cvu As ClassTaxiVoiceUserID In voiceHash.Values
                    Dim cName As String = ""
                    Dim oneCompany As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetCompanyInfoByCompanyIDOnlyCache(cvu.UserId)
                    If oneCompany IsNot Nothing Then
                        cName = oneCompany.companyName
                    End If
                    sb.AppendLine(String.Format("用户:{0}--{1}", cvu.UserId, cName))
                    sb.AppendLine(cvu.GetChannelHashDetails)
                    sb.AppendLine("positionCount:" & cvu.GetPositionHashCount)
                    sum += cvu.GetPositionHashCount

                Next
                Return "总计:" & sum & "  " & sb.ToString
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetDetailsInfo")
            End Try


            Return ""
        End Function

        ''' <summary>
        ''' 处理司机对非语音叫车的抢单
        ''' </summary>
        Public Sub BatchDriverAckNoneVoice(ByVal srcIndex As UInt16, ByVal writeFile As Boolean, ByVal voiceUserId As ClassTaxiVoiceUserID, _
                                           ByVal tid As String, ByVal userID As String, ByVal data As Byte(), ByVal dbStr As String, _
                                           ByVal callSrc As EnumAccessDeviceType, ByVal emptyData As Byte(), ByVal lng As Double, ByVal lat As Double, _
                                           ByVal itcp As TITCP, ByVal smsPwd As String, ByVal smsCustomerID As Integer, ByVal smsUserName As String, _
                                           ByVal isSingleTest As Boolean, ByVal isNav As Boolean, ByVal gaoDeKey As String, ByVal smsProvider As EnumSmsProvider)
            ' Handles a grab of a text call. The call must exist on the user. If it is unacked,
            ' the order's cancel state is checked first. Otherwise the winner is recorded through
            ' SetCallVoiceAcked with mode 2, and the outcome arrives later through the NoneVoice
            ' success or fail events.
            Try
                Dim cvc As ClassTaxiCallVoiceChannel = voiceUserId.GetCallVoice(srcIndex)
                If cvc IsNot Nothing Then
                    Dim index As Integer = 0
                    If Not cvc.IsAcked Then
                        ' The -1 serial and the source label only appear in EndTaxiDriverHttp's
                        ' log lines.
                        Dim cancelResult As EnumTaxiCallAckResult = EndTaxiDriverHttp(databaseStr, srcIndex, userID, cvc.callPhoneNum, callSrc, -1, voiceUserId, "BatchDriverAckNoneVoice")
                        If cancelResult = EnumTaxiCallAckResult.用户取消订单 Then
                            Dim cancelMsg As String = "乘客取消订单"
                            Dim msgBytes As Byte() = ConvertStringToArray(cancelMsg)
                            ' Cancel payload: call index (2), message length (1), message bytes. 3
                            ' + n - 1 is the upper bound, giving exactly 3 + n bytes.
                            Dim cancelData(3 + msgBytes.Length - 1) As Byte
                            Dim indexBytes As Byte() = ConvertShortToArray(srcIndex)
                            Array.Copy(indexBytes, 0, cancelData, index, indexBytes.Length)
                            index += indexBytes.Length
                            cancelData(index) = CByte(msgBytes.Length)
                            index += 1
                            Array.Copy(msgBytes, 0, cancelData, index, msgBytes.Length)
                            My.Application.Log.WriteEntry("开始处理司机确认")
                            ModuleFunction.SendAckCmd(EnumVoiceCmd.乘客取消订单, EnumVoiceCmdResult.成功, cancelData, itcp, writeFile, tid)
                            My.Application.Log.WriteEntry(String.Format("{0}叫车111，乘客取消订单,但已被车牌号{1}终端号{2}抢走3,sendbytes:{3}", tid, cvc.AckVno, cvc.AckTid, BitConverter.ToString(cancelData)))
                            RaiseEvent SendTaxiCallSms(data, cvc.callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_乘客取消订单, cvc.CallIndex, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                        Else
                            Dim ackData(3 + cvc.callPhoneNum.Length - 1) As Byte
                            Dim tmpBytes As Byte() = ConvertShortToArray(srcIndex)
                            Array.Copy(tmpBytes, 0, ackData, index, tmpBytes.Length)
                            index += tmpBytes.Length
                            ackData(index) = CByte(cvc.callPhoneNum.Length)
                            index += 1
                            tmpBytes = ConvertStringToArray(cvc.callPhoneNum)
                            Array.Copy(tmpBytes, 0, ackData, index, tmpBytes.Length)
                            ' The vehicle is looked up by the last 12 characters of the 20-digit
                            ' terminal ID. A missing vehicle is logged, and the grab goes on with
                            ' blank plate, owner and owner phone.
                            Dim vehicleInfo As ClassVehicleInfo = vehicleInfoManager.GetVehicleInfoByTid(Right(tid, 12), dbStr, False, False, -1)
                            Dim vno As String = ""
                            Dim ownerPhone As String = ""
                            Dim owner As String = ""
                            If vehicleInfo IsNot Nothing Then
                                vno = vehicleInfo.VehicleNO
                                ownerPhone = vehicleInfo.OwnerMobileTelephone
                                owner = vehicleInfo.Owner
                            Else
                                My.Application.Log.WriteEntry(String.Format("没有找到对应的车辆信息NoneVoice,tid:{0}, userID:{1}, srcIndex:{2}", tid, userID, srcIndex))
                            End If
                            ' The handlers read this array by position: userID, call channel, user
                            ' object, SMS user name, password, customer ID, single-test flag,
                            ' navigation flag, source, map key, connection string, SMS provider.
                            ' Any change to the order must be made in all four handlers.
                            Dim ackObj As Object = New Object() {userID, cvc, voiceUserId, smsUserName, smsPwd, smsCustomerID, isSingleTest, isNav, callSrc, gaoDeKey, dbStr, smsProvider}
                            ' Removing before adding keeps each handler attached once, however
                            ' many grabs this user object sees.
                            RemoveHandler voiceUserId.SendQiangDanSuccessAckToDriverNoneVoice, AddressOf SendQiangDanSuccessAckToDriverNonVoice
                            AddHandler voiceUserId.SendQiangDanSuccessAckToDriverNoneVoice, AddressOf SendQiangDanSuccessAckToDriverNonVoice
                            RemoveHandler voiceUserId.SendQiangDanFailAckToDriverNoneVoice, AddressOf SendQiangDanFailAckToDriverNonVoice
                            AddHandler voiceUserId.SendQiangDanFailAckToDriverNoneVoice, AddressOf SendQiangDanFailAckToDriverNonVoice
                            ' Text calls use mode 2 and always pass forceAck False; voice calls
                            ' use mode 1.
                            voiceUserId.SetCallVoiceAcked(srcIndex, tid, vno, ackObj, 2, New Decimal(lng), New Decimal(lat), itcp, data, cvc.callPhoneNum, ownerPhone, userID, False, owner)
                        End If
                    Else
                        ' The call is already taken, so the loser's payload names the winning
                        ' plate: call index (2), plate length (1), plate bytes.
                        Dim vnoBytes As Byte() = ConvertStringToArray(cvc.AckVno)
                        Dim failData(3 + vnoBytes.Length - 1) As Byte
                        Dim indexBytes As Byte() = ConvertShortToArray(srcIndex)
                        Array.Copy(indexBytes, 0, failData, index, indexBytes.Length)
                        index += indexBytes.Length
                        failData(index) = CByte(vnoBytes.Length)
                        index += 1
                        Array.Copy(vnoBytes, 0, failData, index, vnoBytes.Length)
                        index += indexBytes.Length
                        ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_订单已被抢, failData, itcp, writeFile, tid)
                        RaiseEvent SendTaxiCallSms(data, cvc.callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_订单已被抢, cvc.CallIndex, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                    End If
                Else
                    ' An unknown call index is answered with 失败_叫车语音不存在 and reported to the host
                    ' with an empty phone number.
                    ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_叫车语音不存在, emptyData, itcp, writeFile, tid)
                    RaiseEvent SendTaxiCallSms(data, "", tid, "", "", "", "", EnumVoiceCmdResult.失败_叫车语音不存在, 0, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchDriverAckNoneVoice:" & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' 处理司机对语音叫车的抢单
        ''' </summary>
        Public Sub BatchDriverAckVoice(ByVal srcIndex As UInt16, ByVal writeFile As Boolean, ByVal voiceUserId As ClassTaxiVoiceUserID, _
                                       ByVal tid As String, ByVal userID As String, ByVal oridata As Byte(), ByVal dbStr As String, _
                                       ByVal callSrc As EnumAccessDeviceType, ByVal emptyData As Byte(), ByVal lng As Double, ByVal lat As Double, _
                                       ByVal itcp As TITCP, ByVal smsPwd As String, ByVal smsCustomerID As Integer, ByVal smsUserName As String, _
                                       ByVal isSingleTest As Boolean, ByVal isNav As Boolean, ByVal gaoDeKey As String, ByVal forceAck As Boolean, _
                                       ByVal smsProvider As EnumSmsProvider)
            Try
                ' Works like the text path, but the call must also hold voice data. It uses the
                ' voice handlers, mode 1, and the caller's forceAck. No passenger-cancel check is
                ' made here.
                Dim cvc As ClassTaxiCallVoiceChannel = voiceUserId.GetCallVoice(srcIndex)
                If cvc IsNot Nothing Then
                    Dim index As Integer = 0
                    ' A call whose voice list is Nothing or empty gets 失败_叫车语音不存在. For an empty
                    ' list, the payload still carries the call index and the channel's current
                    ' AckVno.
                    If cvc.CallVoiceData IsNot Nothing Then
                        If cvc.CallVoiceData.Count > 0 Then
                            If Not cvc.IsAcked Then
                                Dim vehicleInfo As ClassVehicleInfo = vehicleInfoManager.GetVehicleInfoByTid(Right(tid, 12), dbStr, False, False, -1)
                                Dim vno As String = ""
                                Dim ownerPhone As String = ""
                                Dim owner As String = ""
                                If vehicleInfo IsNot Nothing Then
                                    vno = vehicleInfo.VehicleNO
                                    ownerPhone = vehicleInfo.OwnerMobileTelephone
                                    owner = vehicleInfo.Owner
                                Else
                                    My.Application.Log.WriteEntry(String.Format("没有找到对应的车辆信息,tid:{0}, userID:{1}, srcIndex:{2}", tid, userID, srcIndex))
                                End If
                                ' Uses the same twelve-element layout as the text path, and the
                                ' voice handlers read it by the same positions.
                                Dim ackObj As Object = New Object() {userID, cvc, voiceUserId, smsUserName, smsPwd, smsCustomerID, isSingleTest, isNav, callSrc, gaoDeKey, dbStr, smsProvider}
                                RemoveHandler voiceUserId.SendQiangDanSuccessAckToDriverVoice, AddressOf SendQiangDanSucessAckToDriver
                                RemoveHandler voiceUserId.SendQiangDanFailAckToDriverVoice, AddressOf SendQiangDanFailAckToDriver
                                AddHandler voiceUserId.SendQiangDanSuccessAckToDriverVoice, AddressOf SendQiangDanSucessAckToDriver
                                AddHandler voiceUserId.SendQiangDanFailAckToDriverVoice, AddressOf SendQiangDanFailAckToDriver
                                voiceUserId.SetCallVoiceAcked(srcIndex, tid, vno, ackObj, 1, New Decimal(lng), New Decimal(lat), itcp, oridata, cvc.callPhoneNum, ownerPhone, userID, forceAck, owner)
                            Else
                                Dim vnoBytes As Byte() = ConvertStringToArray(cvc.AckVno)
                                Dim failData(3 + vnoBytes.Length - 1) As Byte
                                Dim indexBytes As Byte() = ConvertShortToArray(srcIndex)
                                Array.Copy(indexBytes, 0, failData, index, indexBytes.Length)
                                index += indexBytes.Length
                                failData(index) = CByte(vnoBytes.Length)
                                index += 1
                                Array.Copy(vnoBytes, 0, failData, index, vnoBytes.Length)
                                index += indexBytes.Length
                                ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_订单已被抢, failData, itcp, writeFile, tid)
                                My.Application.Log.WriteEntry(String.Format("{0}语音叫车，但已被车牌号{1}终端号{2}抢走5,sendbytes:{3}", tid, cvc.AckVno, cvc.AckTid, BitConverter.ToString(failData)))
                                RaiseEvent SendTaxiCallSms(oridata, cvc.callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_订单已被抢, cvc.CallIndex, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                            End If
                        Else
                            Dim vnoBytes As Byte() = ConvertStringToArray(cvc.AckVno)
                            Dim failData(3 + vnoBytes.Length - 1) As Byte
                            Dim indexBytes As Byte() = ConvertShortToArray(srcIndex)
                            Array.Copy(indexBytes, 0, failData, index, indexBytes.Length)
                            index += indexBytes.Length
                            failData(index) = CByte(vnoBytes.Length)
                            index += 1
                            Array.Copy(vnoBytes, 0, failData, index, vnoBytes.Length)
                            index += indexBytes.Length
                            My.Application.Log.WriteEntry(String.Format("{0}语音叫车，但已被车牌号{1}终端号{2}抢走2,sendbytes:{3}", tid, cvc.AckVno, cvc.AckTid, BitConverter.ToString(failData)))
                            ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_叫车语音不存在, failData, itcp, writeFile, tid)
                            RaiseEvent SendTaxiCallSms(oridata, cvc.callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_叫车语音不存在, cvc.CallIndex, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                        End If
                    Else
                        ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_叫车语音不存在, emptyData, itcp, writeFile, tid)
                        RaiseEvent SendTaxiCallSms(oridata, cvc.callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_叫车语音不存在, cvc.CallIndex, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                    End If
                Else
                    ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_叫车语音不存在, emptyData, itcp, writeFile, tid)
                    RaiseEvent SendTaxiCallSms(oridata, "", tid, "", "", "", "", EnumVoiceCmdResult.失败_叫车语音不存在, 0, userID, "", callSrc, New Decimal(lng), New Decimal(lat))
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, String.Format("BatchDriverAckVoice:StackTrace:{0}", ex.StackTrace))
            End Try
        End Sub

        Public Sub SendQiangDanFailAckToDriverNonVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle, ByVal ackVno As String, ByVal ackTid As String)
            ' Raised by the user object for a losing driver of a text call. The loser gets
            ' 失败_订单已被抢 with the winning plate from ackVno, and the host gets SendTaxiCallSms. cav
            ' supplies the loser's connection, terminal ID, original frame, phone and position.
            Try
                Dim index As Integer = 0

                Dim lastSend As Byte() = ConvertStringToArray(ackVno)
                ' Payload: call index (2), plate length (1), plate. For example, a 7-byte plate
                ' gives 10 bytes.
                Dim senData(3 + lastSend.Length - 1) As Byte
                '再次遍历所有的voiceUser，向已加入call的其他用户发送已被抢单的命令
                Dim neeSendCavIndex As UInt16 = cav.callIndex
                Dim tcp As TITCP = cav.itcp
                Dim tid As String = cav.tid
                Dim callData() As Byte = cav.oriData
                Dim callPhoneNum As String = cav.callPhoneNum
                Dim index1 As Integer = 0
                ' Only the user ID, call channel and source are used from the array; the SMS and
                ' map fields are read but not needed for a loss.
                Dim userID As String = o(index1)
                index1 += 1
                Dim cvc As ClassTaxiCallVoiceChannel = o(index1)
                index1 += 1
                Dim cvu As ClassTaxiVoiceUserID = o(index1)
                index1 += 1
                Dim smsUserName As String = o(index1)
                index1 += 1
                Dim smsPwd As String = o(index1)
                index1 += 1
                Dim smsCustomerID As Integer = o(index1)
                index1 += 1
                Dim isSingleTest As Boolean = o(index1)
                index1 += 1
                Dim isNav As Boolean = o(index1)
                index1 += 1
                Dim callDeviceType As EnumAccessDeviceType = o(index1)
                index1 += 1
                Dim gaoDeKey As String = o(index1)
                index1 += 1
                Dim dbStr As String = o(index1)
                index1 += 1

                Dim indexBytes As Byte() = ConvertShortToArray(neeSendCavIndex)
                Array.Copy(indexBytes, 0, senData, index, indexBytes.Length)
                index += indexBytes.Length
                senData(index) = lastSend.Length
                index += 1
                Array.Copy(lastSend, 0, senData, index, lastSend.Length)
                index += indexBytes.Length
                ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_订单已被抢, senData, tcp, _isWriteFileLog, tid)
                RaiseEvent SendTaxiCallSms(callData, callPhoneNum, tid, "", "", "", "", EnumVoiceCmdResult.失败_订单已被抢, cvc.CallIndex, userID, "", callDeviceType, cav.lng, cav.lat)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendQiangDanFailAckToDriverNonVoice")
            End Try

        End Sub
        Public Sub SendQiangDanSuccessAckToDriverNonVoice(ByVal o As Object, ByVal cav As ClassCallAckVehicle)
            Dim callDeviceType As EnumAccessDeviceType
            Dim cvc As ClassTaxiCallVoiceChannel
            Dim callData() As Byte

            Dim vno As String
            Dim tcp As TITCP
            Dim userID As String
            Dim driverPhoneNum As String
            Dim index As Integer
            Dim serverCallid As UInt16
            Dim lng, lat As Decimal
            Dim lastSendData As Byte()
            Dim tmpBytes As Byte()
            Dim sw As String
            Dim sender As ClassTaxiVoiceUserID
            Dim isWriteCvi As Boolean
            Dim isSingleTest As Boolean
            Dim needsendacktodriver As Boolean
            Dim smsUserName As String
            Dim smsPwd As String
            Dim smsCustomerID As Integer
            Dim gaoDeKey As String
            Dim dbStr As String
            Dim smsProvider As EnumSmsProvider
            Try

                ' Handles the winner of a text call, in this order: ack the winner with the caller
                ' phone; read the order's addresses and raise NeedSendCallUserinfoToDriver; look
                ' up the driver's address if the navigation flag is set; broadcast the result;
                ' raise RecDriverAck; release queued calls; send and record the passenger SMS;
                ' raise SendTaxiCallSms.
                tcp = cav.itcp
                callData = cav.oriData
                vno = cav.vno
                sw = cav.tid
                lng = cav.lng
                lat = cav.lat
                driverPhoneNum = cav.driverPhoneNum
                serverCallid = cav.callIndex
                index = 0
                ' First payload: call index (2), phone length (1), phone. New Byte(2 + n) gives 3
                ' + n bytes, so an 11-digit phone gives 14.
                lastSendData = New Byte(2 + cav.callPhoneNum.Length) {}

                tmpBytes = ConvertShortToArray(serverCallid)
                Array.Copy(tmpBytes, 0, lastSendData, index, tmpBytes.Length)
                index += tmpBytes.Length
                lastSendData(index) = CType(cav.callPhoneNum.Length, Byte)
                index += 1
                tmpBytes = ConvertStringToArray(cav.callPhoneNum)
                Array.Copy(tmpBytes, 0, lastSendData, index, tmpBytes.Length)


                isWriteCvi = _isWriteFileLog

                My.Application.Log.WriteEntry("开始处理司机确认")

                ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.成功, lastSendData, tcp, isWriteCvi, sw)
                index = 0
                userID = o(index)
                index += 1
                cvc = o(index)
                index += 1
                sender = o(index)
                index += 1
                smsUserName = o(index)
                index += 1
                smsPwd = o(index)
                index += 1
                smsCustomerID = o(index)
                index += 1
                isSingleTest = o(index)
                index += 1
                ' Element 7 holds the navigation flag from the grab frame, and it alone decides
                ' whether reverse geocoding runs.
                needsendacktodriver = o(index)
                index += 1
                callDeviceType = o(index)
                index += 1
                gaoDeKey = o(index)
                index += 1
                dbStr = o(index)
                index += 1
                smsProvider = o(index)

                ' The order is read by call index and caller phone. Without a match, the addresses
                ' sent to the driver stay empty.
                Dim scv As ClassTaxiCallMsg = taxiCallMsgManager.GetClassByCallIDCallPhone(databaseStr, CType(serverCallid, Integer), cvc.callPhoneNum)
                Dim depAddr As String = ""
                Dim destAddr As String = ""
                If scv IsNot Nothing Then
                    depAddr = scv.depAddr
                    destAddr = scv.destAddr

                End If
                RaiseEvent NeedSendCallUserinfoToDriver(lastSendData, cvc.callPhoneNum, depAddr, destAddr, sw, vno)

                Dim ackDepAddr As String = ""
                If needsendacktodriver Then
                    Dim obj As GaoDe.ClassGetGaoDeAddrSync = New GaoDe.ClassGetGaoDeAddrSync
                    ' GaoDe reverse geocoding of the driver's position. The address is used only
                    ' when info equals "ok" in any case, and the first road name is appended when
                    ' there is one.
                    Dim gar As GaoDeAddrResult = obj.GetAddr(gaoDeKey, CType(lng, Double), CType(lat, Double), 0)
                    If isWriteCvi Then
                        My.Application.Log.WriteEntry(String.Format("去查地址准备发送短信到{0},lng:{1},lat:{2}", cvc.callPhoneNum, lng, lat))

                    End If

                    If gar IsNot Nothing AndAlso gar.info IsNot Nothing AndAlso gar.info.ToLower = "ok" Then

                        With gar.regeocode
                            ackDepAddr = .formatted_address
                            If .roads.Length > 0 Then
                                ackDepAddr = ackDepAddr & " " & .roads(0).ToString
                            End If
                            If isWriteCvi Then
                                My.Application.Log.WriteEntry(String.Format("地址{1}查询到，准备发送短信到{0},lng:{2},lat:{3}", cvc.callPhoneNum, ackDepAddr, lng, lat))
                            End If

                        End With
                    End If

                End If

                ' ASCII commas and semicolons are replaced with full-width ones before the address
                ' goes into the broadcast and the SMS.
                ackDepAddr = ackDepAddr.Replace(",", "，")

                ackDepAddr = ackDepAddr.Replace(";", "；")
                ackDepAddr = zipCodeManager.CompactAddrXian(ackDepAddr)

                Dim vnoData() As Byte = ConvertStringToArray(vno)
                ' The buffer is reused for the broadcast: source (1), call index (2), plate length
                ' (1), plate, address length (1), address. With a 7-byte plate it first becomes 11
                ' bytes, then grows by the address length plus one, so a 20-byte address gives 32.
                ReDim Preserve lastSendData(3 + vnoData.Length)
                Dim idx As Integer = 0
                lastSendData(idx) = cvc.CallSrc
                idx += 1
                tmpBytes = ConvertShortToArray(cvc.CallIndex)
                Array.Copy(tmpBytes, 0, lastSendData, idx, tmpBytes.Length)
                idx += tmpBytes.Length
                lastSendData(idx) = CType(vnoData.Length, Byte)
                idx += 1
                Array.Copy(vnoData, 0, lastSendData, idx, vnoData.Length)
                idx += vnoData.Length
                Dim cwb As Byte() = ConvertStringToArray(ackDepAddr)
                ReDim Preserve lastSendData(lastSendData.Length + cwb.Length)
                lastSendData(idx) = CType(cwb.Length, Byte)
                idx += 1
                Array.Copy(cwb, 0, lastSendData, idx, cwb.Length)


                ' Sent to every terminal of the user, with the winner's terminal ID as sender.
                sender.SendVoiceMsgToAll(cvc.AckTid, tcp, isSingleTest, isWriteCvi, lastSendData, EnumVoiceCmd.软件坐标系经纬度信息回复, EnumVoiceCmdResult.成功)
                My.Application.Log.WriteEntry("结束处理司机确认")
                RaiseEvent RecDriverAck(callData, sw, vno, driverPhoneNum, cvc.CallIndex, userID, cvc.callPhoneNum, ackDepAddr, callDeviceType, lng, lat)
                ' Calls held back in the user's queue are released once this call has a winner.
                sender.BatchSendQueueOnAck()


                Dim companyName As String = ""
                Dim taxiCompanyPhone As String = ""

                ' Without company info, the SMS text gets the 企业信息不全 suffix. With isSendSms False,
                ' it gets the 短信禁发 suffix. In both cases it is only reported through
                ' SendTaxiCallSms and not sent.
                Dim tc As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetCompanyInfoByCompanyID(userID, databaseStr)
                If tc IsNot Nothing Then
                    companyName = tc.companyName
                    taxiCompanyPhone = tc.servicePhone
                    If tc.isSendSms Then
                        ' Template arguments: {0} line break, {1} driver phone, {2} address, {3}
                        ' plate, {4} company name, {5} service phone, {6} driver name. Every '#'
                        ' is removed from the result.
                        Dim sendSms As String = String.Format(_callSmsModel, vbCrLf, driverPhoneNum, ackDepAddr, vno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")
                        ' The provider selected by smsProvider sends the text to the caller, and a
                        ' non-Nothing return is logged to the SMS table. Any other provider value
                        ' sends nothing, yet SendTaxiCallSms still reports 成功.
                        Select Case smsProvider


                            Case EnumSmsProvider.ObsetSMS
                                Dim basm As ClassObsetSmsManager = New ClassObsetSmsManager
                                Dim tmpstring As String = basm.SendSms(CStr(smsCustomerID), smsUserName, smsPwd, cvc.callPhoneNum, sendSms, cvc)
                                If tmpstring IsNot Nothing Then


                                    Dim smsResult As String = tmpstring
                                    If cvc IsNot Nothing Then
                                        My.Application.Log.WriteEntry(String.Format("{0}短信发送111结果{1},tid:{2},userID:{3},taxiCompanyName:{4}, taxiCompanyPhone:{5},sendsms:{6}", cvc.callPhoneNum, smsResult.ToString, sw, userID, companyName, taxiCompanyPhone, sendSms))
                                        Dim yujingmanager As ClassZenrirenYujingSms = New ClassZenrirenYujingSms

                                        With yujingmanager

                                            .createDate = Now

                                            .Doc_Number = cvc.CallIndex

                                            .yuJingSite = userID
                                            .yuJingContent = sendSms
                                            .rcvPhone = cvc.callPhoneNum
                                            .userName = cvc.AckVno
                                            .userRole = 1
                                        End With
                                        yuJingSmsManager.Insert(databaseStr, yujingmanager)
                                    Else
                                        My.Application.Log.WriteEntry(String.Format("cvc is nothing,{0}", smsResult.ToString))
                                    End If

                                End If

                            Case EnumSmsProvider.中联绿森软件
                                Dim basm As ClassLcqxtSmsManager = New ClassLcqxtSmsManager
                                Dim tmpstring As ClassLcqxtReturnsms = basm.SendSms(CStr(smsCustomerID), smsUserName, smsPwd, cvc.callPhoneNum, sendSms, cvc)
                                If tmpstring IsNot Nothing Then


                                    Dim smsResult As ClassLcqxtReturnsms = tmpstring
                                    If cvc IsNot Nothing Then
                                        Dim yujingmanager As ClassZenrirenYujingSms = New ClassZenrirenYujingSms

                                        With yujingmanager

                                            .createDate = Now

                                            .Doc_Number = cvc.CallIndex

                                            .yuJingSite = userID
                                            .yuJingContent = sendSms
                                            .rcvPhone = cvc.callPhoneNum
                                            .userName = cvc.AckVno
                                            .userRole = 1
                                        End With
                                        yuJingSmsManager.Insert(databaseStr, yujingmanager)
                                    Else
                                        My.Application.Log.WriteEntry(String.Format("cvc is nothing,{0}", smsResult.ToString))
                                    End If

                                End If
                        End Select

                        RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, vno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)
                        If isWriteCvi Then
                            My.Application.Log.WriteEntry(String.Format("sendSms1:{0}, lng:{1}, lat:{2}", sendSms, lng, lat))
                        End If
                    Else

                        Dim sendSms As String = String.Format(_callSmsModel & "--短信禁发", vbCrLf, driverPhoneNum, ackDepAddr, vno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")

                        RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, vno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)

                    End If
                Else

                    Dim sendSms As String = String.Format(_callSmsModel & "--企业信息不全", vbCrLf, driverPhoneNum, ackDepAddr, vno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")
                    RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, vno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)
                    If isWriteCvi Then
                        My.Application.Log.WriteEntry(String.Format("sendSms3:{0}, lng:{1}, lat:{2}", sendSms, lng, lat))
                    End If

                End If

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendQiangDanSuccessAckToDriverNonVoice" & ex.StackTrace)
            End Try


        End Sub
        Public Sub SendQiangDanFailAckToDriver(ByVal o As Object, ByVal cav As ClassCallAckVehicle, ByVal ackVno As String, ByVal ackTid As String)
            Dim callDeviceType As EnumAccessDeviceType
            Dim cvc As ClassTaxiCallVoiceChannel
            Dim sw As String
            Dim userID As String
            Dim index As Integer
            Dim serverCallid As UInt16
            Dim tcp As TITCP
            Dim callData() As Byte
            Try
                ' Voice-call counterpart of SendQiangDanFailAckToDriverNonVoice, with the same
                ' payload and events. Of the unpacked array, only the user ID and source are used.
                serverCallid = cav.callIndex
                tcp = cav.itcp
                sw = cav.tid

                callData = cav.oriData

                Dim index1 As Integer = 0

                ' Payload: call index (2), plate length (1), plate taken from ackVno, the winner's
                ' plate.
                Dim vnoData() As Byte = ConvertStringToArray(ackVno)
                Dim senData(3 + vnoData.Length - 1) As Byte

                Dim indexBytes As Byte() = ConvertShortToArray(serverCallid)
                Array.Copy(indexBytes, 0, senData, index1, indexBytes.Length)
                index1 += indexBytes.Length
                senData(index1) = CType(vnoData.Length, Byte)
                index1 += 1
                Array.Copy(vnoData, 0, senData, index1, vnoData.Length)
                index1 += indexBytes.Length


                index = 0
                userID = o(index)
                index += 1
                cvc = o(index)
                index += 1
                Dim cvu As ClassTaxiVoiceUserID = o(index)
                index += 1
                Dim smsUserName As String = o(index)
                index += 1
                Dim smsPwd As String = o(index)
                index += 1
                Dim smsCustomerID As Integer = o(index)
                index += 1
                Dim isSingleTest As Boolean = o(index)
                index += 1
                Dim isNav As Boolean = o(index)
                index += 1
                callDeviceType = o(index)
                index += 1
                Dim gaoDeKey As String = o(index)
                index += 1
                Dim dbStr As String = o(index)
                index += 1

                ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.失败_订单已被抢, senData, tcp, _isWriteFileLog, sw)

                RaiseEvent SendTaxiCallSms(callData, cav.callPhoneNum, sw, "", "", "", "", EnumVoiceCmdResult.失败_订单已被抢, cav.callIndex, userID, "", callDeviceType, cav.lng, cav.lat)


            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendQiangDanFailAckToDriver" & ex.StackTrace)


            End Try


        End Sub
        ''' <summary>
        ''' 向用户发送司机抢单成功的命令
        ''' </summary>
        ''' <param name="cav"></param>
        Public Sub SendQiangDanSucessAckToDriver(ByVal o As Object, ByVal cav As ClassCallAckVehicle)
            Dim callDeviceType As EnumAccessDeviceType
            Dim cvc As ClassTaxiCallVoiceChannel
            Dim callData() As Byte

            Dim sw, ackVno As String
            Dim tcp As TITCP
            Dim userID As String
            Dim driverPhoneNum As String
            Dim index As Integer
            Dim serverCallid As UInt16
            Dim lng, lat As Decimal
            Dim lastSendData As Byte()
            Dim tmpBytes As Byte()
            Dim sender As ClassTaxiVoiceUserID
            Dim isWriteCvi As Boolean
            Dim isSingleTest As Boolean
            Dim needsendacktodriver As Boolean
            Dim smsUserName As String
            Dim smsPwd As String
            Dim smsCustomerID As Integer
            Dim gaoDeKey As String
            Dim dbStr As String
            Dim smsProvider As EnumSmsProvider
            Dim ackDepAddr As String
            Dim companyName As String, taxiCompanyPhone As String
            Try
                ' Handles the winner of a voice call. Unlike the text path, it does not read the
                ' order from the database, so NeedSendCallUserinfoToDriver gets empty addresses.
                ' Separate Try blocks keep a failed address lookup from stopping the broadcast,
                ' and a failed broadcast from stopping RecDriverAck and the SMS.
                If cav Is Nothing Then
                    My.Application.Log.WriteEntry("SendQiangDanSucessAckToDriver cav is nothing")
                    Return
                End If


                tcp = cav.itcp
                callData = cav.oriData

                ackVno = cav.vno

                sw = cav.tid

                lng = cav.lng
                lat = cav.lat
                driverPhoneNum = cav.driverPhoneNum
                serverCallid = cav.callIndex
                index = 0
                ' First payload: call index (2), phone length (1), phone, the same as in the text
                ' path.
                lastSendData = New Byte(2 + cav.callPhoneNum.Length) {}

                tmpBytes = ConvertShortToArray(serverCallid)
                Array.Copy(tmpBytes, 0, lastSendData, index, tmpBytes.Length)
                index += tmpBytes.Length
                lastSendData(index) = CType(cav.callPhoneNum.Length, Byte)
                index += 1
                tmpBytes = ConvertStringToArray(cav.callPhoneNum)
                Array.Copy(tmpBytes, 0, lastSendData, index, tmpBytes.Length)


                isWriteCvi = _isWriteFileLog
                index = 0
                userID = o(index)
                index += 1
                cvc = o(index)
                index += 1
                sender = o(index)
                index += 1
                smsUserName = o(index)
                index += 1
                smsPwd = o(index)
                index += 1
                smsCustomerID = o(index)
                index += 1
                isSingleTest = o(index)
                index += 1
                needsendacktodriver = o(index)
                index += 1
                callDeviceType = o(index)
                index += 1
                gaoDeKey = o(index)
                index += 1
                dbStr = o(index)
                index += 1
                ackDepAddr = ""
                ' The SMS provider is the last element; ackDepAddr is reset so that a skipped or
                ' failed lookup leaves an empty address.
                smsProvider = o(index)
                Try

                    ModuleFunction.SendAckCmd(EnumVoiceCmd.司机抢单确认, EnumVoiceCmdResult.成功, lastSendData, tcp, isWriteCvi, sw)
                    RaiseEvent NeedSendCallUserinfoToDriver(lastSendData, cav.callPhoneNum, "", "", sw, ackVno)

                    If needsendacktodriver Then
                        Try
                            Dim obj As GaoDe.ClassGetGaoDeAddrSync = New GaoDe.ClassGetGaoDeAddrSync
                            Dim gar As GaoDeAddrResult = obj.GetAddr(gaoDeKey, CType(lng, Double), CType(lat, Double), 0)
                            If gar IsNot Nothing Then


                                If gar.info IsNot Nothing AndAlso gar.info.ToLower = "ok" Then
                                    ' The regeocode result, its address and its road list must all
                                    ' exist before the address is used. An empty road list leaves
                                    ' just the formatted address.
                                    If gar.regeocode IsNot Nothing AndAlso gar.regeocode.formatted_address IsNot Nothing AndAlso gar.regeocode.roads IsNot Nothing Then

                                        With gar.regeocode
                                            ackDepAddr = .formatted_address
                                            If .roads.Length > 0 Then
                                                ackDepAddr = ackDepAddr & " " & .roads(0).ToString
                                            Else
                                                My.Application.Log.WriteEntry("get gaodeAddr fail,gar is ok,但 roads长度为0 " & gar.info)
                                            End If
                                        End With
                                    Else
                                        My.Application.Log.WriteEntry("get gaodeAddr fail,gar params is nothing " & gar.info)

                                    End If
                                Else
                                    My.Application.Log.WriteEntry("get gaodeAddr fail,gar isnot ok or gar.info is nothing,result is: " & IIf(gar.info Is Nothing, "gar.info is nothing", gar.info))
                                End If
                            Else
                                My.Application.Log.WriteEntry("get gaodeAddr fail,gar is nothing")
                            End If
                        Catch ex123 As Exception
                            My.Application.Log.WriteException(ex123, TraceEventType.Critical, "SendQiangDanSucessAckToDriver4444:" & ex123.StackTrace)
                        End Try
                    End If

                    ' The same character replacement and shortening as in the text path, applied
                    ' even when the address is empty.
                    ackDepAddr = ackDepAddr.Replace(",", "，")
                    ackDepAddr = ackDepAddr.Replace(";", "；")
                    ackDepAddr = zipCodeManager.CompactAddrXian(ackDepAddr)



                Catch ex3333 As Exception
                    My.Application.Log.WriteException(ex3333, TraceEventType.Critical, "SendQiangDanSucessAckToDriver3333:" & ex3333.StackTrace)

                End Try
                Try
                    Dim vnoData() As Byte = ConvertStringToArray(ackVno)
                    ' Builds the same broadcast layout as the text path: source, call index, plate
                    ' length, plate, address length, address.
                    ReDim Preserve lastSendData(3 + vnoData.Length)
                    Dim idx As Integer = 0
                    lastSendData(idx) = cvc.CallSrc
                    idx += 1
                    tmpBytes = ConvertShortToArray(cvc.CallIndex)
                    Array.Copy(tmpBytes, 0, lastSendData, idx, tmpBytes.Length)
                    idx += tmpBytes.Length
                    lastSendData(idx) = CType(vnoData.Length, Byte)
                    idx += 1
                    Array.Copy(vnoData, 0, lastSendData, idx, vnoData.Length)
                    idx += vnoData.Length
                    ' An empty plate is logged, and the broadcast is still sent with length 0.
                    If vnoData.Length = 0 Then
                        My.Application.Log.WriteEntry(String.Format("车牌号长度为0，222，ackvno:{0},userid:{1},callindex:{2},vehicleno:{3}", cvc.AckVno, userID, cvc.CallIndex, ackVno))
                    End If
                    Dim cwb As Byte() = ConvertStringToArray(ackDepAddr)
                    ReDim Preserve lastSendData(lastSendData.Length + cwb.Length)
                    lastSendData(idx) = CType(cwb.Length, Byte)
                    idx += 1
                    Array.Copy(cwb, 0, lastSendData, idx, cwb.Length)


                    sender.SendVoiceMsgToAll(cvc.AckTid, tcp, isSingleTest, isWriteCvi, lastSendData, EnumVoiceCmd.软件坐标系经纬度信息回复, EnumVoiceCmdResult.成功)
                    ' Queued calls are released only if the broadcast went through, because both
                    ' calls share this Try.
                    sender.BatchSendQueueOnAck()

                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendQiangDanSucessAckToDriver1111:" & ex.StackTrace)
                End Try

                Try


                    RaiseEvent RecDriverAck(callData, sw, ackVno, driverPhoneNum, cvc.CallIndex, userID, cvc.callPhoneNum, ackDepAddr, callDeviceType, lng, lat)


                    taxiCompanyPhone = ""
                    companyName = ""

                    ' Company info, SMS sending and recording follow the same three branches as
                    ' the text path, with ackVno as the plate.
                    Dim tc As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetCompanyInfoByCompanyID(userID, databaseStr)
                    If tc IsNot Nothing Then
                        companyName = tc.companyName
                        taxiCompanyPhone = tc.servicePhone
                        If tc.isSendSms Then
                            Dim sendSms As String = String.Format(_callSmsModel, vbCrLf, driverPhoneNum, ackDepAddr, ackVno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")
                            Select Case smsProvider

                                Case EnumSmsProvider.ObsetSMS
                                    Dim basm As ClassObsetSmsManager = New ClassObsetSmsManager
                                    Dim tmpstring As String = basm.SendSms(CStr(smsCustomerID), smsUserName, smsPwd, cvc.callPhoneNum, sendSms, cvc)
                                    If tmpstring IsNot Nothing Then


                                        Dim smsResult As String = tmpstring
                                        If cvc IsNot Nothing Then
                                            My.Application.Log.WriteEntry(String.Format("{0}短信发送111结果{1},tid:{2},userID:{3},taxiCompanyName:{4}, taxiCompanyPhone:{5},sendsms:{6}", cvc.callPhoneNum, smsResult.ToString, sw, userID, companyName, taxiCompanyPhone, sendSms))
                                            Dim yujingmanager As ClassZenrirenYujingSms = New ClassZenrirenYujingSms

                                            With yujingmanager

                                                .createDate = Now

                                                .Doc_Number = cvc.CallIndex

                                                .yuJingSite = userID
                                                .yuJingContent = sendSms
                                                .rcvPhone = cvc.callPhoneNum
                                                .userName = cvc.AckVno
                                                .userRole = 1
                                            End With
                                            yuJingSmsManager.Insert(databaseStr, yujingmanager)
                                        Else
                                            My.Application.Log.WriteEntry(String.Format("cvc is nothing,{0}", smsResult.ToString))
                                        End If

                                    End If
                                Case EnumSmsProvider.中联绿森软件
                                    Dim basm As ClassLcqxtSmsManager = New ClassLcqxtSmsManager
                                    Dim tmpstring As ClassLcqxtReturnsms = basm.SendSms(CStr(smsCustomerID), smsUserName, smsPwd, cvc.callPhoneNum, sendSms, cvc)
                                    If tmpstring IsNot Nothing Then


                                        Dim smsResult As ClassLcqxtReturnsms = tmpstring
                                        If cvc IsNot Nothing Then
                                            My.Application.Log.WriteEntry(String.Format("{0}短信发送111结果{1},tid:{2},userID:{3},taxiCompanyName:{4}, taxiCompanyPhone:{5},sendsms:{6}", cvc.callPhoneNum, smsResult.ToString, sw, userID, companyName, taxiCompanyPhone, sendSms))
                                            Dim yujingmanager As ClassZenrirenYujingSms = New ClassZenrirenYujingSms

                                            With yujingmanager

                                                .createDate = Now

                                                .Doc_Number = cvc.CallIndex

                                                .yuJingSite = userID
                                                .yuJingContent = sendSms
                                                .rcvPhone = cvc.callPhoneNum
                                                .userName = cvc.AckVno
                                                .userRole = 1
                                            End With
                                            yuJingSmsManager.Insert(databaseStr, yujingmanager)
                                        Else
                                            My.Application.Log.WriteEntry(String.Format("cvc is nothing,{0}", smsResult.ToString))
                                        End If

                                    End If

                            End Select

                            RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, ackVno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)
                            If isWriteCvi Then
                                My.Application.Log.WriteEntry(String.Format("sendSms1:{0}, lng:{1}, lat:{2}", sendSms, lng, lat))

                            End If
                        Else
                            '调试，允许发但不真发出去
                            Dim sendSms As String = String.Format(_callSmsModel & "--短信禁发", vbCrLf, driverPhoneNum, ackDepAddr, ackVno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")

                            RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, ackVno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)
                            If isWriteCvi Then
                                My.Application.Log.WriteEntry(String.Format("sendSms2:{0}, lng:{1}, lat:{2}", sendSms, lng, lat))

                            End If
                        End If
                    Else

                        Dim sendSms As String = String.Format(_callSmsModel & "--企业信息不全", vbCrLf, driverPhoneNum, ackDepAddr, ackVno, companyName, taxiCompanyPhone, cav.driverName).Replace("#", "")

                        RaiseEvent SendTaxiCallSms(callData, cvc.callPhoneNum, sw, ackVno, driverPhoneNum, ackDepAddr, companyName, EnumVoiceCmdResult.成功, cvc.CallIndex, userID, sendSms, callDeviceType, lng, lat)
                        If isWriteCvi Then
                            My.Application.Log.WriteEntry(String.Format("sendSms3:{0}, lng:{1}, lat:{2}", sendSms, lng, lat))

                        End If
                    End If
                Catch ex1 As Exception
                    My.Application.Log.WriteException(ex1, TraceEventType.Critical, "SendQiangDanSucessAckToDriver2222:" & ex1.StackTrace)
                End Try


            Catch ex0 As Exception
                My.Application.Log.WriteException(ex0, TraceEventType.Critical, "SendQiangDanSucessAckToDriver000:" & ex0.StackTrace)

            End Try
        End Sub


        ''' <summary>
        '''  单次材料文件收到结束标志时触发颜此事件
        ''' </summary>
        ''' <param name="phoneNum"></param>
        ''' <param name="callSrc"></param>
        ''' <param name="callChannel"></param>
        ''' <param name="result"></param>
        ''' <param name="callId"></param>
        ''' <param name="companyID"></param>
        ''' <param name="callData"></param>
        Public Sub TaxiCallVoiceRcvEndSubEvent(ByVal o As Object, ByVal phoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal callChannel As Byte, ByVal result As EnumVoiceCmdResult, _
                                               ByVal callId As UInt16, ByVal companyID As String, ByVal callData() As Byte, ByVal dbSn As Integer)
            ' Relays the user object's event unchanged; both forwarding paths attach it just
            ' before BatchFirstVoice.
            RaiseEvent TaxiCallVoiceRcvEnd(o, phoneNum, callSrc, callChannel, result, callId, companyID, callData, dbSn)
        End Sub

        Public Function GetAckCmd(ByVal cmd As EnumVoiceCmd, ByVal result As EnumVoiceCmdResult, ByVal data As Byte()) As Byte()

            Try

                ' Builds one outgoing frame: 0x7E, command, result, 2-byte length, data, 0x7F.
                ' That is 6 bytes plus the data, so 3 data bytes give 9. A result byte sits where
                ' incoming frames carry terminal and user IDs. The method returns Nothing only
                ' when it throws.
                Dim sendData(6 + data.Length - 1) As Byte
                Dim index As Integer = 0
                Dim len As UInt16
                sendData(index) = headFlag
                index += 1

                sendData(index) = cmd
                index += 1
                sendData(index) = result
                index += 1

                len = data.Length


                ' The length is written high byte first. For example, 300 bytes of data give 0x01
                ' then 0x2C.
                sendData(index) = (len >> 8) And &HFF
                index += 1
                sendData(index) = len And &HFF
                index += 1

                System.Array.Copy(data, 0, sendData, index, data.Length)
                index += data.Length
                sendData(index) = endFlag


                Return sendData

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceManager_GetAckCmd")
            End Try
            Return Nothing
        End Function

#End Region

#End Region


    End Class


End Namespace
