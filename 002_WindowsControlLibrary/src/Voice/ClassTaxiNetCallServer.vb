Imports WindowsControlLibrary.GaoDe
Imports ClassLibraryGB
Namespace Voice
''' <summary>
''' One instance serves one UDP endpoint. The host hands every received datagram to BatchRec and
''' listens to the Rec* events for application work. It must itself transmit the bytes carried by
''' NeedSendToTerminal to the ip and port given with them, because nothing here owns a socket.
''' </summary>
Public Class ClassTaxiNetCallServer
    Private platFormImeiValue As String = "999999999999"
    ''' <summary>
    ''' Read-only view of platFormImeiValue; nothing in the class assigns a new value to it.
    ''' </summary>
    Public ReadOnly Property platFormImei As String
        Get
            Return platFormImeiValue
        End Get
    End Property
    ''' <summary>
    ''' Per-instance managers. Within this class only the three fields passed to SetZipCodeManager
    ''' are ever replaced after construction.
    ''' </summary>
    Private tempGroupManager As New ClassTempGroupManager

    ''' <summary>
    ''' Gives the vehicle list of a temporary group to the 临时分组位置更新 case, which notifies every other
    ''' member.
    ''' </summary>
    Private tempGroupIngManager As New ClassTempGroupingManager
    ''' <summary>
    ''' Receives one running record per finished order in the order-finish case, and has that
    ''' record's rating updated in the 用户评价 case.
    ''' </summary>
    Private taxiRunningInfoManager As New ClassTaxiRunningInfoManager
    ''' <summary>
    ''' Supplies the per-terminal fee settings that the order-finish case reads to price a trip.
    ''' </summary>
    Private taxiFeeSetManager As New ClassTaxiFeeSetManager
    ''' <summary>
    ''' Returns a vehicle's stored track points between an order's start and end times; the trip
    ''' distance and the history route are both built from them.
    ''' </summary>
    Private planetManager As New ClassPlanetDataManager
    ''' <summary>
    ''' Used by BatchWriteHistoryData, which the order-finish case queues on a thread-pool thread.
    ''' </summary>
    Private historyRoadInfoManager As New ClassHistoryRoadInfoManager

    ''' <summary>
    ''' Two-byte start marker. It is given to packetManager to find frame starts in incoming data,
    ''' and Escape writes it at the front of every outgoing frame. It must stay declared above
    ''' packetManager, because instance field initializers run in declaration order and
    ''' packetManager's constructor receives these arrays.
    ''' </summary>
    Dim headBytes As Byte() = {&H7D, &H7D}
    ''' <summary>
    ''' Two-byte end marker, paired with headBytes in the same way; Escape writes it as the last two
    ''' bytes of each outgoing frame.
    ''' </summary>
    Dim endBytes As Byte() = {&H7E, &H7E}

    ''' <summary>
    ''' Resolves a terminal id or a vehicle number to ClassVehicleInfo. Every parsed packet looks up
    ''' its sender here to get the vehicle serial passed with RecPosition.
    ''' </summary>
    Dim vehicleInfoManager As New ClassVehicleInfoManager

    ''' <summary>
    ''' Reassembles raw datagram bytes into frames delimited by headBytes and endBytes.
    ''' RecEntirePacket carries a complete frame with the UdpClientStateObject given to BatchRec as
    ''' sender, and RecEntirePacketLog reports rejected data.
    ''' </summary>
    Private WithEvents packetManager As New ClassBatchEntirePacket(headBytes, endBytes)


    ''' <summary>
    ''' File in the application's directory that SaveCmdHash writes and ReadCmdHash reads, holding
    ''' the pending-command table sendCmdList.
    ''' </summary>
    Private cmdHashFile As String = My.Application.Info.DirectoryPath & "\udpCmd.mem"

    ''' <summary>
    ''' Set from the constructor's writeFile argument; it only gates the extra address-lookup log
    ''' lines in the driver-grab case.
    ''' </summary>
    Dim writeLog As Boolean

    ''' <summary>
    ''' Blacklisted caller numbers keyed by tel. A hit in either BatchCallMsgAdd overload rejects
    ''' the call with 失败_已禁用 and index -2.
    ''' </summary>
    Private blackPhoneHash As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Replaces the blacklist as a whole. A Nothing list leaves the current entries untouched,
    ''' while an empty list clears them all.
    ''' </summary>
    Public Sub SetBlackPhoneList(ByVal bpl As List(Of ClassTaxiCallPhoneBlack))
        If bpl IsNot Nothing Then
            blackPhoneHash.Clear()
            For Each i As ClassTaxiCallPhoneBlack In bpl
                ' Hashtable.Add throws on a repeated tel. Clear has already run by then, so the
                ' table is left holding only the entries added before the duplicate.
                blackPhoneHash.Add(i.tel, i.Clone)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaced by SetZipCodeManager; here it is used only to shorten the reverse-geocoded driver
    ''' address before RecDriverAckOrder is raised.
    ''' </summary>
    Private zipCodeManager As New ClassZipCodeManager()
    ''' <summary>
    ''' Looks up company records by id. BatchCallMsgAdd rejects a call whose company id is unknown
    ''' here with 当地无服务, and the grab case attaches the driver's record to RecDriverAckOrder.
    ''' </summary>
    Private taxiCompanyInfoManager As New ClassTaxiCompanyInfoManager

    ''' <summary>
    ''' Written only when a call's company is unknown, storing -2 against the call's sn together
    ''' with its departure address.
    ''' </summary>
    Private taxiCallMsgManager As New ClassTaxiCallMsgManager
    ''' <summary>
    ''' Resolves a driver's terminal id to registration info. The grab, finish and driver-cancel
    ''' cases stop early when it returns Nothing, and call fan-out skips drivers whose reviewStatus
    ''' is not 审核通过.
    ''' </summary>
    Private taxiCallUserManager As New ClassTaxiCallUserinfoManager(True)

    ''' <summary>
    ''' Lets the host share its own manager instances with this server. Packets handled before this
    ''' call use the instances created by the field initializers above.
    ''' </summary>
    Public Sub SetZipCodeManager(ByVal _zipCodeManager As ClassZipCodeManager, ByVal _taxiCompanyInfoManager As ClassTaxiCompanyInfoManager, ByVal _taxiCallUserManager As ClassTaxiCallUserinfoManager)
        zipCodeManager = _zipCodeManager
        taxiCompanyInfoManager = _taxiCompanyInfoManager
        taxiCallUserManager = _taxiCallUserManager
    End Sub

    ''' <summary>
    ''' Connection string passed to every manager call that touches the database.
    ''' </summary>
    Private _databaseStr As String = ""
    ''' <summary>
    ''' Selects the fee formula in the order-finish case; 普通用户 is the default.
    ''' </summary>
    Private _userLocationNum As EnumUserLocationNum = EnumUserLocationNum.普通用户
    ''' <summary>
    ''' Key passed to ClassGetGaoDeAddrSync.GetAddr when a successful grab looks up the driver's
    ''' address.
    ''' </summary>
    Private _gaoDeKey As String = ""


    ''' <summary>
    ''' Stores settings only; packet handling starts when the host calls BatchRec.
    ''' </summary>
    Public Sub New(ByVal writeFile As Boolean, ByVal dbStr As String, ByVal gaoDeKey As String, ByVal userLocationNum As EnumUserLocationNum)
        writeLog = writeFile
        _databaseStr = dbStr

        _userLocationNum = userLocationNum
        _gaoDeKey = gaoDeKey
    End Sub

    ''' <summary>
    ''' Shared counter behind GetSerialNo. Every frame Escape builds consumes one value, replies
    ''' included.
    ''' </summary>
    Private _serialNo As Integer = 0
    ''' <summary>
    ''' Returns the next outgoing serial. From 0 the first call returns 1, and 65530 is followed by
    ''' 65531. The call after that sees a value above 65530, resets the counter and returns 0, then
    ''' counting resumes at 1.
    ''' </summary>
    Function GetSerialNo() As UShort
        If _serialNo > 65530 Then _serialNo = 0 Else Threading.Interlocked.Add(_serialNo, 1)
        Return CType(_serialNo, UShort)
    End Function

    ''' <summary>
    ''' Entry point for raw datagram bytes. An exception from reassembly is logged as critical with
    ''' the input in hex rather than thrown to the caller.
    ''' </summary>
    Public Sub BatchRec(ByVal recBytes As Byte(), ByVal ar As UdpClientStateObject)
        Try
            packetManager.BatchEntirePacket(recBytes, ar)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchRec:" & BitConverter.ToString(recBytes))
        End Try

    End Sub

    ''' <summary>
    ''' Raised by the 数据转发 case with the inner data block and with the whole body from the type byte
    ''' onward. SendTransData can send that body on unchanged under 转发数据转发.
    ''' </summary>
    Public Event RecDataTrans(ByVal sender As Object, ByVal dataTransType As EnumDataTransType, ByVal dstObj As String, ByVal transData As Byte(), ByVal transEntireData As Byte(), _
                              ByVal deviceType As EnumAccessDeviceType, ByVal userType As EnumClientUserType)

    ''' <summary>
    ''' Raised for the ack-style commands and for 声音消息上传, 推送确认, 状态更新 and 订单管理, carrying the first
    ''' two payload bytes as ackSerialNo.
    ''' </summary>
    Public Event RecClientAck(ByVal sender As Object, ByVal cmd As EnumAppUdpCmd, ByVal ackSerialNo As UShort, ByVal recAUB As ClassAppCommBasic)

    ''' <summary>
    ''' Raised after a temporary-group change has been pushed to the other logged-in members. sender
    ''' is the raw frame, and oriTid is the terminal that reported the change.
    ''' </summary>
    Public Event RecTempGroupChangeEvent(ByVal sender As Object, ByVal tempGroupID As Integer, ByVal tempGroupName As String, ByVal oprState As EnumDatabaseOprState, _
                     ByVal oprMan As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal oriTid As String)

    ''' <summary>
    ''' Raised for multimedia uploads addressed to one person; multiFlag is the length-prefixed
    ''' string that follows the position block and type byte.
    ''' </summary>
    Public Event RecMultimedia(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal multiFlag As String, ByVal mt As EnumMultiMediaType, ByVal recAUB As ClassAppCommBasic)

    ''' <summary>
    ''' Group variant: groupStr names the target group and srcObjId is the uploading terminal; an
    ''' ack echoing multiFlag is sent back to the sender afterwards.
    ''' </summary>
    Public Event RecMultimediaGroup(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal multiFlag As String, ByVal mt As EnumMultiMediaType, ByVal groupStr As String, ByVal recAUB As ClassAppCommBasic, ByVal srcObjId As String)
    ''' <summary>
    ''' User variant: groupStr carries the length-prefixed name read after multiFlag, and srcObjId
    ''' is the uploading terminal.
    ''' </summary>
    Public Event RecMultimediaUser(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal multiFlag As String, ByVal mt As EnumMultiMediaType, ByVal groupStr As String, ByVal recAUB As ClassAppCommBasic, ByVal srcObjId As String)

    ''' <summary>
    ''' Raised for position uploads. dstObj and dstType tell the host whether to forward to nobody,
    ''' a group or a user, and vehicleSN is -1 when the sender has no vehicle record.
    ''' </summary>
    Public Event RecPosition(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal recAUB As ClassAppCommBasic, ByVal dstObj As String, ByVal dstType As EnumDataTransType, ByVal vehicleSN As Integer)

    ''' <summary>
    ''' Raised by BatchCallMsgAdd for accepted and rejected calls. callIndex is the allocated order
    ''' index on success and -2 for a blacklisted number or an unknown company.
    ''' </summary>
    Public Event RecTaxiCallMsg(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal callMsg As ClassTaxiCallMsg, ByVal callInfoBytes As Byte(), ByVal result As EnumTaxiCallAckResult, ByVal callIndex As Integer, ByVal deviceType As EnumAccessDeviceType)

    ''' <summary>
    ''' Raised by the grab case for each outcome. On success auccm is the order and driverAddr the
    ''' looked-up, shortened driver address; on failure auccm is Nothing and ackVno is empty.
    ''' </summary>
    Public Event RecDriverAckOrder(ByVal sender As Object, ByVal pos As ClassSendMsg, ByVal callIndex As UShort, ByVal result As EnumTaxiCallAckResult, ByVal ackVno As String, ByVal auccm As ClassAndroidUdpClientCallMsg, ByVal deviceType As EnumAccessDeviceType, ByVal driverAddr As String, _
                                   ByVal driverInfo As ClassTaxiCallUserinfo, ByVal taxiCompanyInfo As ClassTaxiCompanyInfo)
    ''' <summary>
    ''' Raised by the driver-cancel case. auucm is Nothing whenever no order was found, and result
    ''' then carries the failure code.
    ''' </summary>
    Public Event RecDriverCancelOrder(ByVal sender As Object, ByVal callIndex As UShort, ByVal cancelReason As EnumCancelReason, ByVal companyId As String, ByVal auucm As ClassAndroidUdpClientCallMsg, ByVal result As EnumTaxiCallAckResult, ByVal deviceType As EnumAccessDeviceType)
    ''' <summary>
    ''' Raised by the passenger-cancel case with result 已应答_成功确认 whether or not the order was found,
    ''' so handlers must check auucm for Nothing.
    ''' </summary>
    Public Event RecPassengerCancelOrder(ByVal sender As Object, ByVal callIndex As UShort, ByVal cancelReason As EnumCancelReason, ByVal companyId As String, ByVal auucm As ClassAndroidUdpClientCallMsg, ByVal result As EnumTaxiCallAckResult, ByVal deviceType As EnumAccessDeviceType)

    ''' <summary>
    ''' Parses one complete frame: head (2), serial (2), command, user type, device type,
    ''' terminal-id length and ASCII id, then two more header bytes. It then dispatches on the
    ''' command. Each branch reads its payload and advances index past what it consumed. After the
    ''' Select, one pending command for the sender is resent and the frame is logged in hex. An
    ''' exception no branch catches is logged with the frame and ends handling of this packet.
    ''' </summary>
    Private Sub packetManager_RecEntirePacket(ByVal sender As Object, ByVal entirePacket As Byte()) Handles packetManager.RecEntirePacket
        Try
            ' packetManager passes the UdpClientStateObject given to BatchRec as sender; replies
            ' go to the RemoteIp and RemotePort it holds.
            Dim recUdpClient As UdpClientStateObject = sender

            Dim ip As String = recUdpClient.RemoteIp
            Dim port As Integer = recUdpClient.RemotePort

            ' Skips the two headBytes. For an 11-character terminal id the header ends at
            ' 2+2+1+1+1+1+11+2 = 21, which is where every payload starts.
            Dim index As Integer = 2
            Dim sn As UShort = GetShortFromByteArray(entirePacket, index)
            index += 2
            ' Command, user type and device type are single bytes converted straight to their
            ' enums. A command byte no Case lists only reaches the resend check and logging after
            ' the Select.
            Dim cmd As EnumAppUdpCmd = entirePacket(index)
            index += 1
            Dim cuserType As EnumClientUserType = entirePacket(index)
            index += 1
            Dim deviceType As EnumAccessDeviceType = entirePacket(index)
            index += 1
            Dim tidImeLength As Byte = entirePacket(index)
            index += 1
            ' The id is decoded as ASCII using the preceding length byte, so an id longer than 255
            ' bytes cannot be expressed.
            Dim tidImei As String = Text.Encoding.ASCII.GetString(entirePacket, index, tidImeLength)
            index += tidImeLength

            ' Vehicle serial for RecPosition; stays -1 when the terminal id has no vehicle record.
            Dim vsn As Integer = -1
            Dim vInfo As ClassVehicleInfo = vehicleInfoManager.GetVehicleInfoByTid(tidImei, _databaseStr)
            If vInfo IsNot Nothing Then
                vsn = vInfo.vsn
            End If


            ' Read only to step index over two header bytes; in frames built by Escape this slot
            ' holds the content length.
            Dim reserveWord As UShort = GetShortFromByteArray(entirePacket, index)
            index += 2

            Dim snBytes As Byte() = ConvertShortToArray(sn)
            ' Header summary handed to the host with the position, multimedia, ack and other
            ' events. recBytes keeps the whole frame, markers included.
            Dim aub As New ClassAppCommBasic
            With aub
                .cmd = cmd
                .cuserType = cuserType
                .deviceType = deviceType
                .ip = ip
                .port = port
                .recBytes = entirePacket
                .serialNo = sn
                .tidImei = tidImei
            End With

            Select Case cmd
                Case EnumAppUdpCmd.定位信息上传
                    ' BatchPosition consumes the fixed position block and advances index ByRef. It
                    ' also refreshes the sender's entry in tm, which SendCommandToTer and the
                    ' direct senders consult for a terminal's address.
                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)
                    RaiseEvent RecPosition(sender, pos, aub, "", EnumDataTransType.无, vsn)
                    ' The first Case lists device types that need nothing more. Driver device
                    ' types with a registration also push the position into their company object,
                    ' and any other type is only logged.
                    Select Case deviceType
                        Case EnumAccessDeviceType.网约车安卓乘客端, EnumAccessDeviceType.网约车苹果乘客端, EnumAccessDeviceType.微信
                        Case EnumAccessDeviceType.网约车安卓司机端, EnumAccessDeviceType.网约车苹果司机端
                            Dim driverInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(tidImei)
                            If driverInfo IsNot Nothing Then
                                Dim driverCompanyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(driverInfo.companyID)
                                driverCompanyInfo.DriversPositionUpdate(pos)
                                My.Application.Log.WriteEntry(String.Format("{0},tid:{1}上传数据，找到对应的注册信息{2},loadon:{3}", deviceType, tidImei, driverInfo.companyID, pos.IsLoadOn))
                            Else
                                My.Application.Log.WriteEntry(String.Format("{0},tid:{1}上传数据，但无对应注册信息", deviceType, tidImei))
                            End If
                        Case Else
                            My.Application.Log.WriteEntry(String.Format("{0},tid:{1}上传数据，没有处理", deviceType, tidImei))

                    End Select

                    ' The position ack is three bytes: the frame's serial and 已应答_成功确认.
                    SendCommandAckToTer(EnumAppUdpCmd.应答定位信息上传, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)

                ' Blind-area upload. The ack is sent before the group name is read, so a frame cut
                ' short after the position block is still acked, while the read throws and the
                ' event is skipped.
                Case EnumAppUdpCmd.上传盲区定位信息
                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)
                    SendCommandAckToTer(EnumAppUdpCmd.应答上传盲区定位信息, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)
                    ' The destination group name is length-prefixed directly after the position
                    ' block.
                    Dim groupNameLength As Byte = entirePacket(index)
                    index += 1
                    Dim groupName As String = GetStringFromByteArray(entirePacket, groupNameLength, index)
                    RaiseEvent RecPosition(sender, pos, aub, groupName, EnumDataTransType.转发给分组, vsn)

                ' Unlike the blind-area case, the ack here is sent only after the RecPosition
                ' handlers return.
                Case EnumAppUdpCmd.上传位置给用户

                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)
                    Dim userLength As Byte = entirePacket(index)
                    index += 1
                    Dim userName As String = GetStringFromByteArray(entirePacket, userLength, index)
                    RaiseEvent RecPosition(sender, pos, aub, userName, EnumDataTransType.转发给用户, vsn)

                    SendCommandAckToTer(EnumAppUdpCmd.上传位置给用户应答, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)

                ' After the position block comes one multimedia type byte and a length-prefixed
                ' flag string.
                Case EnumAppUdpCmd.上传多媒体信息到个人

                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)

                    Dim multiMediaType As EnumMultiMediaType = entirePacket(index)
                    index += 1
                    Dim flagLength As Byte = entirePacket(index)
                    index += 1
                    Dim flagInfo As String = GetStringFromByteArray(entirePacket, flagLength, index)

                    RaiseEvent RecMultimedia(Me, pos, flagInfo, multiMediaType, aub)

                Case EnumAppUdpCmd.上传多媒体信息到分组

                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)

                    Dim multiMediaType As EnumMultiMediaType = entirePacket(index)
                    index += 1
                    Dim flagLength As Byte = entirePacket(index)
                    index += 1
                    Dim flagInfo As String = GetStringFromByteArray(entirePacket, flagLength, index)
                    ' Steps past the flag string so the group name that follows can be read.
                    index += flagLength

                    Dim groupLength As Byte = entirePacket(index)
                    index += 1
                    Dim groupStr As String = GetStringFromByteArray(entirePacket, groupLength, index)
                    RaiseEvent RecMultimediaGroup(Me, pos, flagInfo, multiMediaType, groupStr, aub, tidImei)
                    ' The ack body echoes the flag string after the serial and result byte.
                    SendCommandMultiMediaAckToTer(EnumAppUdpCmd.上传多媒体信息到分组应答, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn, flagInfo)

                Case EnumAppUdpCmd.上传多媒体信息到用户
                    Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)
                    Dim multiMediaType As EnumMultiMediaType = entirePacket(index)
                    index += 1
                    Dim flagLength As Byte = entirePacket(index)
                    index += 1
                    Dim flagInfo As String = GetStringFromByteArray(entirePacket, flagLength, index)
                    index += flagLength

                    Dim appNameLength As Byte = entirePacket(index)
                    index += 1
                    Dim appName As String = GetStringFromByteArray(entirePacket, appNameLength, index)
                    RaiseEvent RecMultimediaUser(Me, pos, flagInfo, multiMediaType, appName, aub, tidImei)

                ' Login carries no payload. The ack goes first, then tm records the sender's
                ' address with 断电后登录 mode and zero coordinates.
                Case EnumAppUdpCmd.终端登录

                    SendCommandAckToTer(EnumAppUdpCmd.应答终端登录, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)
                    tm.UpDateVehicle(tidImei, recUdpClient.RemoteIp, recUdpClient.RemotePort, Nothing, EnumIsValideGps.无效定位, EnumTerminalLoginMode.断电后登录, 0, 0, 0)

                ' These commands, and those in the second empty Case below, get no reply; only the
                ' pending-command resend and logging after the Select run for them.
                Case EnumAppUdpCmd.终端登出, EnumAppUdpCmd.查询中心服务器控制权, EnumAppUdpCmd.申请中心服务器切换, EnumAppUdpCmd.推送断开
                ' Each of these carries a two-byte value right after the header, passed on as
                ' ackSerialNo; index is not advanced because nothing else is read.
                Case EnumAppUdpCmd.声音消息应答, EnumAppUdpCmd.多媒体消息应答, EnumAppUdpCmd.多媒体数据上传应答, EnumAppUdpCmd.用户信息上传应答
                    Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                    RaiseEvent RecClientAck(Me, cmd, callIndex, aub)
                Case EnumAppUdpCmd.通知出租车上传, EnumAppUdpCmd.通知出租车上传盲区信息, EnumAppUdpCmd.通知指定司机上传多媒体信息到个人, EnumAppUdpCmd.通知指定司机上传多媒体消息到分组, EnumAppUdpCmd.通知乘客上传多媒体消息到用户
                ' Passenger call. After the position block come the departure and destination
                ' coordinates and addresses, party size, call type, a 7-byte BCD booking time, a
                ' tip byte, a 3-byte BCD navigation distance and a length-prefixed company id. The
                ' raw call body, minus the company id, is what BatchCallMsgAdd forwards to
                ' drivers.
                Case EnumAppUdpCmd.乘客呼叫出租车
                    Try

                        Dim taxiCallMsg As New ClassTaxiCallMsg

                        Dim smCallMsg As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)

                        ' Copies from the departure longitude to six bytes short of the frame's
                        ' end. For a 100-byte frame with the body at offset 45 that is 49 bytes,
                        ' offsets 45 to 93; it is shortened again below once the company-id length
                        ' is known.
                        Dim restContentBytes(entirePacket.Length - index - 3 - 3 - 1) As Byte
                        Array.Copy(entirePacket, index, restContentBytes, 0, restContentBytes.Length)
                        With taxiCallMsg
                            ' Coordinates are 4-byte BCD scaled by 100000: the digits 11612345
                            ' give 116.12345.
                            .depLng = GetBCDStr(entirePacket, 4, index) / 100000
                            index += 4
                            .depLat = GetBCDStr(entirePacket, 4, index) / 100000
                            index += 4

                            Dim depAddrLength As Byte = entirePacket(index)
                            index += 1
                            .depAddr = GetStringFromByteArray(entirePacket, depAddrLength, index)
                            index += depAddrLength

                            .destLng = GetBCDStr(entirePacket, 4, index) / 100000
                            index += 4
                            .destLat = GetBCDStr(entirePacket, 4, index) / 100000
                            index += 4

                            ' depAddrLength is reused as the length of each later string, here the
                            ' destination address.
                            depAddrLength = entirePacket(index)
                            index += 1
                            .destAddr = GetStringFromByteArray(entirePacket, depAddrLength, index)
                            index += depAddrLength

                            .personCount = entirePacket(index)
                            index += 1
                            .callType = entirePacket(index)
                            index += 1
                            ' The booking time is a 7-byte BCD date read by GetDateFromBCDStr,
                            ' hence the step of 7.
                            .yuYueDate = GetDateFromBCDStr(entirePacket, index)
                            index += 7

                            .xiaoFei = entirePacket(index)
                            index += 1

                            ' Three BCD bytes scaled by 100: the digits 001234 give 12.34.
                            .navDistance = GetBCDStr(entirePacket, 3, index) / 100
                            .callPhone = tidImei
                            index += 3

                            ' Length byte of the trailing company id; index now points at its
                            ' first byte.
                            depAddrLength = entirePacket(index)
                            index += 1
                            ' The caller's own reported position is kept apart from the departure
                            ' point. This overload of BatchCallMsgAdd searches for drivers around
                            ' the departure point, while the other overload searches around this
                            ' position.
                            .callLng = smCallMsg.MyRecLongtitude
                            .callLat = smCallMsg.MyRecLatitude
                            .callSrc = deviceType


                            ' Trims the company id and its length byte off the forwarded call
                            ' bytes. With 49 bytes and a 4-byte id the array becomes 44 bytes.
                            Dim tempBytes(restContentBytes.Length - depAddrLength - 1 - 1) As Byte
                            Array.Copy(restContentBytes, 0, tempBytes, 0, tempBytes.Length)
                            restContentBytes = tempBytes
                            Dim companyId As String
                            companyId = GetStringFromByteArray(entirePacket, depAddrLength, index)
                            .companyID = companyId
                            ' isNeedSendToTerminal is True, so the passenger receives the
                            ' 应答乘客呼叫出租车 reply, carrying the allocated call index on success.
                            BatchCallMsgAdd(taxiCallMsg, companyId, ip, port, tidImei, smCallMsg, sn, deviceType, cuserType, restContentBytes, True)
                        End With

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "packetManager_ recEntirePacket" & ex.StackTrace)
                        ' Any parse failure in this case, such as a length byte pointing past the
                        ' frame, is answered with 失败_包格式错误 and call index 0.
                        SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.失败_包格式错误, sn, "", 0)

                    End Try

                ' Driver grab: the position block, then the two-byte call index. The driver must
                ' be registered, its company object loaded and the order still in the company's
                ' table. Each failure is acked with its own result code, reported through
                ' RecDriverAckOrder, and exits before the driver is removed from the order's send
                ' list.
                Case EnumAppUdpCmd.司机抢单
                    Try

                        Dim pos As ClassSendMsg = BatchPosition(index, tidImei, entirePacket, ip, port)
                        Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)


                        Dim driverInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(pos.MyTerminalID)
                        If driverInfo Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("收到司机抢单，但没有找到司机的注册信息，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3}", pos.MyTerminalID, callIndex, deviceType, cuserType))

                            ' Failure acks use the same layout as a winning grab ack, with empty
                            ' passenger fields and zero coordinates.
                            Dim qdERBytes As Byte() = GetQiangDanDriverAckBytes(EnumTaxiCallAckResult.失败_未找到司机信息, callIndex, sn, "", 0, 0, "")
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机抢单, ip, port, tidImei, deviceType, cuserType, qdERBytes, sn)

                            RaiseEvent RecDriverAckOrder(Me, pos, callIndex, EnumTaxiCallAckResult.失败_未找到司机信息, "", Nothing, deviceType, "", _
                                                         driverInfo, Nothing)
                            Exit Try
                        End If
                        ' The database company record and the in-memory company object are both
                        ' keyed by the driver's companyID; only the in-memory object must exist
                        ' for the grab to go on.
                        Dim driverTaxiCompanyInfo As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetCompanyInfoByCompanyID(driverInfo.companyID, _databaseStr)
                        Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(driverInfo.companyID)

                        If companyInfo Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("收到司机抢单，但没有找到对应的企业信息，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3},ClassTaxiCallUserinfo:{4}", pos.MyTerminalID, callIndex, deviceType, cuserType, driverInfo.ToString()))

                            Dim qdERBytes As Byte() = GetQiangDanDriverAckBytes(EnumTaxiCallAckResult.失败_未找到企业信息, callIndex, sn, "", 0, 0, "")
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机抢单, ip, port, tidImei, deviceType, cuserType, qdERBytes, sn)

                            RaiseEvent RecDriverAckOrder(Me, pos, callIndex, EnumTaxiCallAckResult.失败_未找到企业信息, "", Nothing, deviceType, "", driverInfo, driverTaxiCompanyInfo)
                            Exit Try
                        End If
                        ' Orders are looked up by call index within the driver's own company, so
                        ' the same index in another company is a different order.
                        Dim auccm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)

                        If auccm Is Nothing Then
                            My.Application.Log.WriteEntry(String.Format("收到司机抢单，失败_订单已失效，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3},ClassTaxiCallUserinfo:{4}", pos.MyTerminalID, callIndex, deviceType, cuserType, driverInfo.ToString()))

                            Dim qdERBytes As Byte() = GetQiangDanDriverAckBytes(EnumTaxiCallAckResult.失败_订单已失效, callIndex, sn, "", 0, 0, "")

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机抢单, ip, port, tidImei, deviceType, cuserType, qdERBytes, sn)
                            RaiseEvent RecDriverAckOrder(Me, pos, callIndex, EnumTaxiCallAckResult.失败_订单已失效, "", Nothing, deviceType, "", driverInfo, driverTaxiCompanyInfo)
                            Exit Try
                        End If

                        ' isAcked still at 未知_失败 means no driver has taken the order yet, so this
                        ' driver wins; any other value is returned to this driver as its ack
                        ' result. Because isAcked is set to 失败_正在接乘客途中 further down, a second
                        ' driver grabbing the same order is answered with that code.
                        Dim qdResult As EnumTaxiCallAckResult = auccm.isAcked
                        ' netCallState records the last command applied to the order; the status
                        ' query reports it as the order's state.
                        auccm.netCallState = cmd
                        If qdResult = EnumTaxiCallAckResult.未知_失败 Then
                            auccm.SetAcked(EnumTaxiCallAckResult.已应答_成功确认)
                            ' The winning ack adds the passenger's terminal id, departure
                            ' coordinates and call phone.
                            Dim qdrBytes As Byte() = GetQiangDanDriverAckBytes(EnumTaxiCallAckResult.已应答_成功确认, callIndex, sn, auccm.passengerTid, auccm.depLng, auccm.depLat, auccm.callPhone)
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机抢单, ip, port, tidImei, deviceType, cuserType, qdrBytes, sn)

                            ' The vehicle number reported to the passenger falls back to the
                            ' driver's terminal id when no vehicle record exists.
                            Dim ackVno As String = tidImei
                            vInfo = vehicleInfoManager.GetVehicleInfoByTid(tidImei, _databaseStr)
                            If vInfo IsNot Nothing Then
                                ackVno = vInfo.vehicleNO
                            End If
                            ' The driver-id and driver-phone fields both carry pos.MyTerminalID,
                            ' and the position block supplies the driver's current coordinates.
                            Dim callResultBytes As Byte() = GetCallResultACKBytes(callIndex, ackVno, pos.MyTerminalID, pos.MyTerminalID, pos)

                            auccm.ackVno = ackVno
                            auccm.ackTid = tidImei
                            ' Queued through SendCommandToTer, so the result stays in sendCmdList
                            ' and is resent on the passenger's later packets until
                            ' RemoveCmdBySerialNo drops it.
                            SendCommandToTer(EnumAppUdpCmd.通知乘客抢单结果, callResultBytes, auccm.passengerTid, deviceType, cuserType)

                            ' Every other driver the call was fanned out to is told the order is
                            ' gone with 失败_订单已被抢; the winner is skipped by comparing terminal ids.
                            Dim tidListSended As List(Of String) = auccm.GetTidListSendCalInfoToDriver(callIndex)
                            Dim qdAckBytes As Byte() = GetQiangDanAckToOther(callIndex, EnumTaxiCallAckResult.失败_订单已被抢)
                            For Each tid As String In tidListSended
                                If tid <> tidImei Then SendCommandToTer(EnumAppUdpCmd.通知司机抢单结果, qdAckBytes, tid, deviceType, cuserType)
                            Next


                            ' Overrides the 已应答_成功确认 set by SetAcked above, so later grabs and
                            ' cancels see this state.
                            auccm.isAcked = EnumTaxiCallAckResult.失败_正在接乘客途中
                            Dim smsContent As String = ""

                            ' GetAddr is called inline on the packet thread before the event is
                            ' raised. Its address is used only when the response info equals ok,
                            ' compared case-insensitively; otherwise smsContent stays empty.
                            Dim gs As New ClassGetGaoDeAddrSync()
                            Dim dr As GaoDeAddrResult = gs.GetAddr(_gaoDeKey, pos.MyRecLongtitude, pos.MyRecLatitude, 0)
                            If writeLog Then
                                My.Application.Log.WriteEntry(String.Format("去查地址准备发送短信到{0},lng:{1},lat:{2}", auccm.callPhone, pos.MyRecLongtitude, pos.MyRecLatitude))
                            End If

                            If dr.info IsNot Nothing AndAlso dr.info.ToLower = "ok" Then
                                Dim rc As regeocode = dr.regeocode
                                smsContent = rc.formatted_address

                                ' The first returned road is appended after the formatted address,
                                ' separated by a space.
                                If rc.roads.Length > 0 Then
                                    smsContent += " " + rc.roads(0).ToString
                                End If
                                If writeLog Then
                                    My.Application.Log.WriteEntry(String.Format("地址{1}查询到，准备发送短信到{0},lng:{2},lat:{3}", auccm.callPhone, smsContent, pos.MyRecLongtitude, pos.MyRecLatitude))
                                End If
                                rc = Nothing
                            End If
                            ' ASCII commas and semicolons become their full-width forms before
                            ' CompactAddrXian shortens the text.
                            smsContent = smsContent.Replace(",", "，").Replace(";", "；")

                            smsContent = zipCodeManager.CompactAddrXian(smsContent)

                            RaiseEvent RecDriverAckOrder(Me, pos, callIndex, EnumTaxiCallAckResult.已应答_成功确认, ackVno, auccm, deviceType, smsContent, driverInfo, driverTaxiCompanyInfo)


                        Else
                            ' Late grab: the ack reports the order's current state with empty
                            ' passenger fields, and no event is raised.
                            Dim qdrBytes As Byte() = GetQiangDanDriverAckBytes(auccm.isAcked, callIndex, sn, "", 0, 0, "")
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机抢单, ip, port, tidImei, deviceType, cuserType, qdrBytes, sn)

                        End If

                        ' Runs after both the winning and the losing path, dropping this driver
                        ' from the order's pending send list; the early failure exits skip it.
                        auccm.RemoveSendCallInfoToDriver(tidImei, callIndex)
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "司机抢单:" & ex.StackTrace)

                    End Try

                ' Pickup confirmation. The position block and call index are read outside the
                ' inner Try, so a malformed frame ends the whole packet without an ack.
                ' Registration failures are only logged, and the ack at the end is still sent.
                Case EnumAppUdpCmd.司机确认接到乘客
                    BatchPosition(index, tidImei, entirePacket, ip, port)
                    Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                    Try

                        Dim driverInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(tidImei)
                        If Not driverInfo Is Nothing Then

                            Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(driverInfo.companyID)
                            ' Stamps the order's start time, which the finish case later uses as
                            ' the start of the track query.
                            companyInfo.SetStartDate(DateAndTime.Now, callIndex)
                            Dim auccm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)
                            auccm.netCallState = cmd

                        Else
                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的注册信息,cmd:{1}", tidImei, cmd))
                        End If
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "司机确认接到乘客:" & ex.StackTrace)
                    End Try
                    ' The pickup ack is four bytes: the frame's serial, then the call index.
                    SendCommandAckToTer(EnumAppUdpCmd.应答司机确认接到乘客, ip, port, tidImei, deviceType, cuserType, GetPassengerOnCarAckBytes(callIndex, sn), sn)
                ' Order finish: the position block, call index and a pay-mode byte. Once the
                ' driver, company, order, vehicle and track lookups succeed, the trip is priced
                ' and acked to the driver, stored as a running record, announced to the passenger
                ' and written as history on a pool thread. Each failed lookup acks distance and
                ' fee 0 and stops.
                Case EnumAppUdpCmd.司机确认订单结束
                    Try


                        BatchPosition(index, tidImei, entirePacket, ip, port)
                        Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                        index += 2
                        Dim payMode As EnumTaxiPayMode = entirePacket(index)
                        Dim driverInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(tidImei)
                        If driverInfo Is Nothing Then
                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的注册信息,cmd:{1},callIndex:{2}, payMode:{3}", tidImei, cmd, callIndex, payMode))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, 0, 0), sn)


                            Exit Try
                        End If

                        Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(driverInfo.companyID)
                        If companyInfo Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的企业信息,cmd:{1},companyID:{2},callIndex:{3}, payMode:{4}", tidImei, cmd, driverInfo.companyID, callIndex, payMode))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, 0, 0), sn)


                            Exit Try
                        End If

                        Dim auccm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)
                        If auccm Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的叫车信息,cmd:{1},companyID:{2},callIndex:{3}, payMode:{4}", tidImei, cmd, driverInfo.companyID, callIndex, payMode))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, 0, 0), sn)

                            Exit Try
                        End If
                        ' The order is marked ended before the fee is known, so later grabs and
                        ' status queries see 失败_订单已结束 even if pricing fails.
                        auccm.isAcked = EnumTaxiCallAckResult.失败_订单已结束
                        auccm.netCallState = cmd
                        ' SetEndDate runs before the track query below, which reads
                        ' auccm.startTime and auccm.endTime.
                        companyInfo.SetEndDate(DateAndTime.Now, callIndex)
                        ' The vehicle is found by the number stored at grab time, not by the
                        ' sender's terminal id.
                        vInfo = vehicleInfoManager.GetVehicleInfoByVno(auccm.ackVno, _databaseStr, True)
                        If vInfo Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的auccm ackvno信息,cmd:{1},companyID:{2},ackVno:{3},callIndex:{4}, payMode:{5}", tidImei, cmd, driverInfo.companyID, auccm.ackVno, callIndex, payMode))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, 0, 0), sn)

                            Exit Try
                        End If

                        ' Track points between the order's start and end times; a Nothing result
                        ' ends handling with a zero ack.
                        Dim listDistance As List(Of ClassSendMsg) = planetManager.GetPlanetDataByVehicleSn(vInfo.vsn, _databaseStr, auccm.startTime, auccm.endTime)
                        If listDistance Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的ackvno定位信息,cmd:{1},companyID:{2},ackVno:{3},callIndex:{4}, payMode:{5}", tidImei, cmd, driverInfo.companyID, vInfo.vehicleNO, callIndex, payMode))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, 0, 0), sn)

                            Exit Try
                        End If


                        Dim distance As Decimal = GetDistanceFromSmList(listDistance)


                        Dim fee As Decimal = 0
                        ' Fee settings are keyed by the vehicle's terminal id. If they or their
                        ' ToTaxiFeeSet conversion are missing, fee stays 0 and the trip is still
                        ' recorded with its distance.
                        Dim trsr As ClassTaxiFeeSetReport = taxiFeeSetManager.GetClassByTid(_databaseStr, vInfo.TId)
                        If Not trsr Is Nothing Then
                            Dim tfs As ClassTaxiFeeSet = trsr.ToTaxiFeeSet
                            If Not tfs Is Nothing Then
                                ' The night times are read as two leading hour characters and two
                                ' trailing minute characters, so both HHmm and HH:mm parse: 23:00
                                ' gives 23 and 00.
                                Dim nightStartHour As Integer = CType(Left(tfs.nightStartTime, 2), Integer)
                                Dim nightStartMinute As Integer = CType(Right(tfs.nightStartTime, 2), Integer)
                                Dim dtNightStart As Date = New Date(Now.Year, Now.Month, Now.Day, nightStartHour, nightStartMinute, 0)

                                Dim nightEndHour As Integer = CType(Left(tfs.nightEndTime, 2), Integer)
                                Dim nightEndMinute As Integer = CType(Right(tfs.nightEndTime, 2), Integer)


                                ' Builds the night window: start today at nightStart, end tomorrow
                                ' at nightEnd, and shift both back a day if now is still before
                                ' today's nightEnd. With 23:00 to 05:00 at 02:00 the window is
                                ' yesterday 23:00 to today 05:00, so the night price applies. At
                                ' 12:00 the window is today 23:00 to tomorrow 05:00, so the day
                                ' price applies.
                                Dim dtNightEnd As Date = New Date(Now.Year, Now.Month, Now.Day, nightEndHour, nightEndMinute, 0)
                                dtNightEnd = DateAdd(DateInterval.Day, 1, dtNightEnd)
                                If DateAndTime.Now < DateAdd(DateInterval.Day, -1, dtNightEnd) Then
                                    dtNightStart = DateAdd(DateInterval.Day, -1, dtNightStart)
                                    dtNightEnd = DateAdd(DateInterval.Day, -1, dtNightEnd)
                                End If

                                ' Only distance beyond startDistance is charged per unit; a trip
                                ' shorter than startDistance pays the start price and tip only.
                                Dim juli As Decimal = IIf(distance > tfs.startDistance, distance - tfs.startDistance, 0)
                                Select Case _userLocationNum
                                    Case EnumUserLocationNum.普通用户
                                        ' Worked night example: distance 5, startDistance 3,
                                        ' nightPrice 2, nightStartPrice 10 and tip 1 give juli 2
                                        ' and fee 2×2+10+1 = 15. Both bounds are strict, so a
                                        ' finish exactly at the window start is priced by day.
                                        If (DateAndTime.Now > dtNightStart) And (DateAndTime.Now < dtNightEnd) Then
                                            fee = tfs.nightPrice * juli + tfs.nightStartPrice + auccm.xiaoFei

                                            With tfs
                                                My.Application.Log.WriteEntry(String.Format("distance:{0}, nightPrice:{1}, startDistance:{2}, nightStartPrice:{3}, xiaoFei:{4},nightStartTime:{5}, nightEndTime:{6},fee:{7}", distance, .nightPrice, .startDistance, .nightStartPrice, auccm.xiaoFei, .nightStartTime, .nightEndTime, fee))
                                            End With
                                        Else
                                            fee = tfs.dayStartPrice + tfs.dayPrice * juli + auccm.xiaoFei
                                            With tfs
                                                My.Application.Log.WriteEntry(String.Format("distance:{0}, dayPrice:{1}, startDistance:{2}, dayStartPrice:{3}, xiaoFei:{4},fee:{5}", distance, .dayPrice, .startDistance, .dayStartPrice, auccm.xiaoFei, fee))
                                            End With
                                        End If
                                    ' Adds 0.3 to both the total and the chargeable distance, then
                                    ' applies a tiered formula chosen by dayGBPrice. Only 1.6 and
                                    ' 1.7 are handled; any other value leaves fee at 0. The tip is
                                    ' not part of this branch's fee.
                                    Case EnumUserLocationNum.西安分公司
                                        distance += 0.3
                                        juli += 0.3
                                        Dim price As Decimal = 0
                                        Dim StartPrice As Decimal = 0

                                        ' Fixed surcharge of 1 added in every tier.
                                        Dim bjs As Decimal = 1

                                        If (DateAndTime.Now > dtNightStart) And (DateAndTime.Now < dtNightEnd) Then
                                            StartPrice = tfs.nightStartPrice
                                            price = tfs.nightPrice


                                        Else
                                            StartPrice = tfs.dayStartPrice
                                            price = tfs.dayPrice


                                        End If

                                        ' Tiers for dayGBPrice 1.6, traced with startDistance 2,
                                        ' tfs.distance 0.5 and StartPrice 8. A raw 3.7 becomes
                                        ' 4.0, which is under 4.5, and juli becomes 2.0, so fee =
                                        ' 8 + Round(2.0/0.5) + 1 = 13. Math.Round on a Decimal
                                        ' rounds halves to even.
                                        Select Case tfs.dayGBPrice
                                            Case 1.6D
                                                Select Case distance
                                                    Case Is < tfs.startDistance
                                                        fee = StartPrice + bjs
                                                    ' Between startDistance and 3, an extra 1 is added
                                                    ' on top of the rounded per-unit charge.
                                                    Case Is < 3
                                                        fee = StartPrice + Math.Round(juli / tfs.distance) + bjs + 1
                                                    Case Is < 4.5D
                                                        fee = StartPrice + Math.Round(juli / tfs.distance) + bjs
                                                    ' Past 4.5 the fee is start price plus surcharge,
                                                    ' the units up to 4.5, the units past 4.5 by integer
                                                    ' division, and 1 per full 2 past 4.5. With the same
                                                    ' settings, a raw 6.2 becomes 6.5 and gives
                                                    ' 8+1+5+4+1 = 19.
                                                    Case Else
                                                        fee = StartPrice + bjs
                                                        fee += (4.5 - tfs.startDistance) / tfs.distance

                                                        fee += (distance - 4.5) * 10 \ (tfs.distance * 10)
                                                        fee += Int((distance - 4.5)) \ 2
                                                End Select
                                            ' Tiers for 1.7: one per-unit band up to 3.5, then the
                                            ' same over-distance formula as above, anchored at 3.5
                                            ' instead of 4.5.
                                            Case 1.7D
                                                Select Case distance
                                                    Case Is < tfs.startDistance
                                                        fee = StartPrice + bjs
                                                    Case Is < 3.5D
                                                        fee = StartPrice + Math.Round(juli / tfs.distance) + bjs

                                                    Case Else
                                                        fee = StartPrice + bjs
                                                        fee += (3.5 - tfs.startDistance) / tfs.distance

                                                        fee += (distance - 3.5) * 10 \ (tfs.distance * 10)
                                                        fee += Int((distance - 3.5)) \ 2

                                                End Select
                                        End Select

                                        With tfs
                                            My.Application.Log.WriteEntry(String.Format("distance:{0}, price:{1}, startDistance:{2}, startPrice:{3}, xiaoFei:{4},nightStartTime:{5}, nightEndTime:{6},fee:{7}", distance, price, .startDistance, StartPrice, auccm.xiaoFei, .nightStartTime, .nightEndTime, fee))
                                        End With

                                End Select

                            Else
                                My.Application.Log.WriteEntry(String.Format("{0}未找到对应的信息,tfs is nothing,cmd:{1},companyID:{2},ackVno:{3}", tidImei, cmd, driverInfo.companyID, vInfo.TId))

                            End If


                        Else
                            My.Application.Log.WriteEntry(String.Format("{0}未找到对应的taxiFeeSetReport信息,cmd:{1},companyID:{2},ackVno:{3}", tidImei, cmd, driverInfo.companyID, vInfo.TId))

                        End If

                        ' Negative results are clamped to 0 before the fee is sent and stored.
                        If fee <= 0 Then fee = 0

                        ' Ten-byte driver ack: serial, call index, then distance and fee, each
                        ' scaled by 100 into three BCD bytes.
                        SendCommandAckToTer(EnumAppUdpCmd.应答司机确认订单结束, ip, port, tidImei, deviceType, cuserType, GetDDOverAckBytes(callIndex, sn, distance, fee), sn)
                        ' One running record per finished order. The rating case later updates it
                        ' by call index, passenger phone, time window, company id and vehicle
                        ' serial.
                        Dim ti As New ClassTaxiRunningInfo

                        With ti
                            .beginDate = auccm.startTime
                            .endAddr = auccm.destAddr
                            .endDate = auccm.endTime
                            .endLat = auccm.destLat
                            .endLng = auccm.destLng
                            .startAddr = auccm.depAddr
                            .startLat = auccm.depLat
                            .startLng = auccm.depLng
                            .vehicleNo = auccm.ackVno
                            .countDistance = distance
                            .createDate = Now
                            .currentCarNumber = 0
                            .extendFei = 0
                            .loadOffDistance = 0
                            .terminalID = tidImei
                            .tradeFei = fee
                            .tradeType = payMode
                            .weiTimeSecond = 0
                            ' These four columns take the company id, call index, vehicle serial
                            ' and passenger phone, the same values the rating case's Update is
                            ' keyed by.
                            .yingYunZheng = driverInfo.companyID

                            .dianZhaoID = callIndex

                            .yingYunID = vInfo.vsn


                            .zhiGeZheng = auccm.callPhone
                        End With

                        taxiRunningInfoManager.Insert(_databaseStr, ti)


                        ' The passenger notice uses the eight-byte overload, without a serial, and
                        ' is queued so it is resent until acknowledged.
                        SendCommandToTer(EnumAppUdpCmd.通知乘客订单结束并提示付款, GetDDOverAckBytes(callIndex, distance, fee), auccm.passengerTid, deviceType, cuserType)

                        If Not auccm Is Nothing Then
                            ' The element order must match the indexes BatchWriteHistoryDataThread
                            ' unpacks: company id, call index, order, fee, track points, distance.
                            Dim ot As Object = {auccm.companyID, callIndex, auccm, fee, listDistance, distance}
                            ' History writing runs on a thread-pool thread, so the point filters
                            ' and the database insert do not delay this packet's handling.
                            Threading.ThreadPool.QueueUserWorkItem(AddressOf BatchWriteHistoryDataThread, ot)
                        End If


                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "司机确认订单结束" & ex.StackTrace)

                    End Try
                ' Order-status query: a length-prefixed target terminal id, a length-prefixed
                ' company id, then a type byte, 1 for a driver id and 2 for a passenger id. An
                ' unknown company or a missing order is answered with 错误或为空的命令 and zero fields.
                Case EnumAppUdpCmd.查询订单状态

                    Dim pTidLength As Byte = entirePacket(index)

                    index += 1
                    Dim pTid As String = GetStringFromByteArray(entirePacket, pTidLength, index)
                    index += pTidLength
                    Dim companyLength As Byte = entirePacket(index)

                    index += 1
                    Dim companyId As String = GetStringFromByteArray(entirePacket, companyLength, index)
                    index += companyLength


                    Dim qdAckBytes As Byte() = {}


                    Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(companyId)
                    If companyInfo Is Nothing Then

                        My.Application.Log.WriteEntry(String.Format("查询订单状态 {0}未找到对应的企业信息,cmd:{1},companyID:{2},pTid:{3}", tidImei, cmd, companyId, pTid))


                        qdAckBytes = GetQueryDDAckBytes(sn, 0, EnumAppUdpCmd.错误或为空的命令, 0, 0, 0, 0, 0, 0, 0, 0)

                        SendCommandAckToTer(EnumAppUdpCmd.查询订单状态应答, ip, port, tidImei, deviceType, cuserType, qdAckBytes, sn)

                    Else

                        Dim pTidType As Byte = entirePacket(index)

                        Dim auccm As New ClassAndroidUdpClientCallMsg

                        Select Case pTidType
                            Case 1 '司机
                                auccm = companyInfo.GetCallInfoByDriverTid(pTid)
                            Case 2 '乘客
                                auccm = companyInfo.GetCallInfoByPassengerTid(pTid)
                        End Select

                        If auccm Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("查询订单状态 {0}找到对应的企业信息，但没有找到订单,cmd:{1},companyID:{2},pTid:{3}", tidImei, cmd, companyId, pTid))
                            qdAckBytes = GetQueryDDAckBytes(sn, 0, EnumAppUdpCmd.错误或为空的命令, 0, 0, 0, 0, 0, 0, 0, 0)


                            SendCommandAckToTer(EnumAppUdpCmd.查询订单状态应答, ip, port, tidImei, deviceType, cuserType, qdAckBytes, sn)
                        Else
                            My.Application.Log.WriteEntry(String.Format("查询订单状态 {0}找到对应的企业信息,找到订单号:{4},cmd:{1},companyID:{2},pTid:{3}", tidImei, cmd, companyId, pTid, auccm.callID))
                            ' A found order reports its call id, netCallState as the status, both
                            ' end points, and the passenger, driver and vehicle identifiers.
                            qdAckBytes = GetQueryDDAckBytes(sn, auccm.callID, auccm.netCallState, auccm.passengerTid, auccm.depLng, auccm.depLat, auccm.destLng, auccm.destLat, auccm.callPhone, auccm.ackTid, auccm.ackVno)

                            SendCommandAckToTer(EnumAppUdpCmd.查询订单状态应答, ip, port, tidImei, deviceType, cuserType, qdAckBytes, sn)

                        End If
                    End If
                ' Same two-byte read as the ack commands above; the host decides what each of
                ' these commands means.
                Case EnumAppUdpCmd.声音消息上传, EnumAppUdpCmd.推送确认, EnumAppUdpCmd.状态更新, EnumAppUdpCmd.订单管理
                    Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                    RaiseEvent RecClientAck(Me, cmd, callIndex, aub)

                ' Temporary-group change: operation byte, length-prefixed operator name, 4-byte
                ' group id and length-prefixed group name. monitorNameLen is reused for the
                ' group-name length.
                Case EnumAppUdpCmd.临时分组位置更新
                    Dim oprState As EnumDatabaseOprState = entirePacket(index)
                    index += 1
                    Dim monitorNameLen As Integer = entirePacket(index)
                    index += 1
                    Dim oprMan As String = GetStringFromByteArray(entirePacket, monitorNameLen, index)
                    index += monitorNameLen
                    Dim tmpGroupId As Integer = GetInt32FromByteArray(entirePacket, index)
                    index += 4

                    monitorNameLen = entirePacket(index)
                    index += 1
                    Dim tmpGroupName As String = GetStringFromByteArray(entirePacket, monitorNameLen, index)

                    ' Notifies every member of the group except the reporter, but only members tm
                    ' knows. 临时分组变化通知 goes straight to each stored address and is not queued.
                    Dim vehicleList As List(Of ClassVehicleInfo) = tempGroupIngManager.GetVehicleListByGroupID(_databaseStr, tmpGroupId)
                    If Not vehicleList Is Nothing Then
                        For Each vi As ClassVehicleInfo In vehicleList
                            If Not vi.TId = tidImei Then
                                Dim terminal As ClassTerminalLoginInfo = tm.IsContainsTerminal(vi.TId)
                                If Not terminal Is Nothing Then
                                    SendTempGroupChangeToTer(terminal.tIP, terminal.tPort, vi.TId, deviceType, cuserType, oprMan, tmpGroupId, tmpGroupName, oprState)
                                End If
                            End If
                        Next
                    End If
                    ' Raised after the fan-out and before the reporter's ack; sender is the frame
                    ' bytes, not this object.
                    RaiseEvent RecTempGroupChangeEvent(entirePacket, tmpGroupId, tmpGroupName, oprState, oprMan, deviceType, cuserType, tidImei)
                    SendCommandAckToTer(EnumAppUdpCmd.应答临时分组位置更新, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)

                ' Rating: call index, rating byte, length-prefixed text and length-prefixed
                ' company id. The rating is stored only when the order exists and was placed from
                ' the same terminal id; the text itself is only logged.
                Case EnumAppUdpCmd.用户评价
                    Try
                        Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                        index += 2


                        Dim pingJia As EnumPingJiaQi = entirePacket(index)
                        index += 1


                        Dim pingjiaContentLen As Byte = entirePacket(index)
                        index += 1
                        Dim pingjiaContent As String = GetStringFromByteArray(entirePacket, pingjiaContentLen, index)
                        index += pingjiaContentLen


                        Dim companyLen As Byte = entirePacket(index)
                        index += 1
                        Dim companyID As String = GetStringFromByteArray(entirePacket, companyLen, index)

                        My.Application.Log.WriteEntry(String.Format("callIndex:{0}, pingJia:{1}, pingJiaContent:{2}, companyID:{3},tidImei:{4}", callIndex, pingJia, pingjiaContent, companyID, tidImei))

                        Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(companyID)

                        If Not companyInfo Is Nothing Then

                            Dim auccm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)
                            If Not auccm Is Nothing AndAlso auccm.callPhone = tidImei Then

                                vInfo = vehicleInfoManager.GetVehicleInfoByVno(auccm.ackVno, _databaseStr, True)
                                If Not vInfo Is Nothing Then
                                    ' Updates the running record found between callDate and one
                                    ' minute after endTime. A result of 0 rows is acked as
                                    ' 失败_更新失败.
                                    Dim result As Integer = taxiRunningInfoManager.Update(_databaseStr, callIndex, auccm.callPhone, auccm.callDate, DateAndTime.DateAdd(DateInterval.Minute, 1, auccm.endTime), companyID, vInfo.vsn, pingJia)
                                    If result > 0 Then
                                        SendCommandAckToTer(EnumAppUdpCmd.用户评价应答, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)
                                    Else
                                        SendCommandAckToTer(EnumAppUdpCmd.用户评价应答, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_更新失败), sn)
                                        My.Application.Log.WriteEntry("用户评价 失败_更新失败" & String.Format("callIndex:{0}, pingJia:{1}, pingJiaContent:{2}, companyID:{3},tidImei:{4}", callIndex, pingJia, pingjiaContent, companyID, tidImei))
                                    End If
                                Else
                                    SendCommandAckToTer(EnumAppUdpCmd.用户评价应答, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到对应车辆), sn)
                                    My.Application.Log.WriteEntry("用户评价 失败_未找到对应车辆" & String.Format("callIndex:{0}, pingJia:{1}, pingJiaContent:{2}, companyID:{3},tidImei:{4},ackVno:{5}", callIndex, pingJia, pingjiaContent, companyID, tidImei, auccm.ackVno))
                                End If

                            Else
                                SendCommandAckToTer(EnumAppUdpCmd.用户评价应答, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_订单已失效), sn)
                                My.Application.Log.WriteEntry("用户评价 失败_订单已失效" & String.Format("callIndex:{0}, pingJia:{1}, pingJiaContent:{2}, companyID:{3},tidImei:{4}", callIndex, pingJia, pingjiaContent, companyID, tidImei))
                            End If

                        Else
                            SendCommandAckToTer(EnumAppUdpCmd.用户评价应答, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到企业信息), sn)
                            My.Application.Log.WriteEntry("用户评价 失败_未找到企业信息" & String.Format("callIndex:{0}, pingJia:{1}, pingJiaContent:{2}, companyID:{3},tidImei:{4}", callIndex, pingJia, pingjiaContent, companyID, tidImei))
                        End If

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "用户评价:" & ex.StackTrace)
                    End Try

                ' Driver cancel: call index and reason byte. Every reply path sends two acks with
                ' the same serial, first the specific result, then 已应答_成功确认.
                Case EnumAppUdpCmd.司机取消叫车
                    Try
                        Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                        index += 2
                        Dim cancelReason As EnumCancelReason = entirePacket(index)

                        Dim driverInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(tidImei)
                        If driverInfo Is Nothing Then
                            My.Application.Log.WriteEntry(String.Format("司机取消叫车，但没有找到司机的注册信息，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3}", tidImei, callIndex, deviceType, cuserType))


                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到司机信息), sn)
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                            RaiseEvent RecDriverCancelOrder(Me, callIndex, cancelReason, "", Nothing, EnumTaxiCallAckResult.失败_未找到司机信息, deviceType)
                            Exit Try
                        End If

                        Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(driverInfo.companyID)
                        If companyInfo Is Nothing Then

                            My.Application.Log.WriteEntry(String.Format("司机取消叫车，但没有找到对应的企业信息，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3},ClassTaxiCallUserinfo:{4}", tidImei, callIndex, deviceType, cuserType, driverInfo.ToString()))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到企业信息), sn)
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                            RaiseEvent RecDriverCancelOrder(Me, callIndex, cancelReason, driverInfo.companyID, Nothing, EnumTaxiCallAckResult.失败_未找到企业信息, deviceType)
                            Exit Try
                        End If
                        Dim auucm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)
                        If Not auucm Is Nothing Then
                            auucm.netCallState = cmd
                            ' The passenger notice reuses GetNormalAckBytes, so its first two
                            ' bytes are the call index and the third is the cancel reason. It is
                            ' queued for the order's call phone.
                            SendCommandToTer(EnumAppUdpCmd.通知订单已取消, GetNormalAckBytes(callIndex, cancelReason), auucm.callPhone, deviceType, cuserType)


                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                            ' SetAcked runs after both messages are sent, moving the order to
                            ' 司机取消订单.
                            auucm.SetAcked(EnumTaxiCallAckResult.司机取消订单)

                            RaiseEvent RecDriverCancelOrder(Me, callIndex, cancelReason, driverInfo.companyID, auucm, EnumTaxiCallAckResult.已应答_成功确认, deviceType)

                        Else
                            My.Application.Log.WriteEntry(String.Format("司机取消叫车，但没有找到订单，tid:{0},callIndex:{1},deviceType:{2}, cuserType:{3},ClassTaxiCallUserinfo:{4}", tidImei, callIndex, deviceType, cuserType, driverInfo.ToString()))

                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到订单), sn)
                            SendCommandAckToTer(EnumAppUdpCmd.应答司机取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                            RaiseEvent RecDriverCancelOrder(Me, callIndex, cancelReason, driverInfo.companyID, auucm, EnumTaxiCallAckResult.失败_未找到订单, deviceType)
                        End If

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "司机取消叫车:" & ex.StackTrace)
                    End Try
                ' Passenger cancel: call index, reason byte and a length-prefixed company name
                ' that selects the company object.
                Case EnumAppUdpCmd.取消叫车
                    Try
                        Dim callIndex As UShort = GetShortFromByteArray(entirePacket, index)
                        index += 2
                        Dim cancelReason As EnumCancelReason = entirePacket(index)
                        index += 1
                        Dim companyMachNameLen As Byte = entirePacket(index)
                        index += 1
                        Dim companyMatchName As String = GetStringFromByteArray(entirePacket, companyMachNameLen, index)
                        Dim companyInfo As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(companyMatchName)
                        Dim auucm As ClassAndroidUdpClientCallMsg = companyInfo.GetCallHash(callIndex)


                        If Not auucm Is Nothing Then
                            auucm.netCallState = cmd

                            ' What the cancel reaches depends on isAcked. An accepted or boarded
                            ' order notifies only the accepted driver, and an untaken order
                            ' notifies every driver it was sent to. Any other state is answered
                            ' with that state followed by 已应答_成功确认.
                            Select Case auucm.isAcked

                                Case EnumTaxiCallAckResult.已应答_成功确认, EnumTaxiCallAckResult.司机确认已上车
                                    SendCommandToTer(EnumAppUdpCmd.通知订单已取消, GetNormalAckBytes(callIndex, EnumTaxiCallAckResult.用户取消订单), auucm.ackTid, deviceType, cuserType)


                                    SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                                    auucm.SetAcked(EnumTaxiCallAckResult.用户取消订单)

                                Case EnumTaxiCallAckResult.未知_失败
                                    Dim tidList As List(Of String) = auucm.GetTidListSendCalInfoToDriver(callIndex)
                                    For Each tid As String In tidList
                                        SendCommandToTer(EnumAppUdpCmd.通知订单已取消, GetNormalAckBytes(callIndex, EnumTaxiCallAckResult.用户取消订单), tid, deviceType, cuserType)
                                    Next


                                    SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)

                                    auucm.SetAcked(EnumTaxiCallAckResult.用户取消订单)
                                Case Else
                                    SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, auucm.isAcked), sn)

                                    SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)
                            End Select

                        Else

                            SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.失败_未找到订单), sn)

                            SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)
                        End If
                        RaiseEvent RecPassengerCancelOrder(Me, callIndex, cancelReason, companyMatchName, auucm, EnumTaxiCallAckResult.已应答_成功确认, deviceType)

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "乘客取消叫车:" & ex.StackTrace)
                        ' On failure the caller gets 系统服务失败 followed by 已应答_成功确认, and
                        ' RecPassengerCancelOrder is not raised.
                        SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.系统服务失败), sn)

                        SendCommandAckToTer(EnumAppUdpCmd.应答取消叫车, ip, port, tidImei, deviceType, cuserType, GetNormalAckBytes(sn, EnumTaxiCallAckResult.已应答_成功确认), sn)
                    End Try
                ' Data relay: type byte, length-prefixed ASCII destination id, two-byte data
                ' length and the data. transEntireData keeps this whole body, from the type byte
                ' up to the three trailing frame bytes, so it can be sent on as is.
                Case EnumAppUdpCmd.数据转发
                    Try
                        Dim transEntireData(entirePacket.Length - index - 3 - 1) As Byte
                        Array.Copy(entirePacket, index, transEntireData, 0, transEntireData.Length)

                        Dim dataTransType As EnumDataTransType = entirePacket(index)
                        index += 1
                        Dim dstTidLength As Byte = entirePacket(index)
                        index += 1
                        Dim dstTid As String = GetStringFromByteArrayAscii(entirePacket, dstTidLength, index)
                        index += dstTidLength
                        Dim transLength As UShort = GetShortFromByteArray(entirePacket, index)
                        index += 2
                        ' A transLength of 0 gives an empty array.
                        Dim transData(transLength - 1) As Byte
                        Array.Copy(entirePacket, index, transData, 0, transLength)

                        RaiseEvent RecDataTrans(Me, dataTransType, dstTid, transData, transEntireData, deviceType, cuserType)

                        SendCommandAckToTer(EnumAppUdpCmd.应答数据转发, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, sn)

                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "数据转发:" & ex.StackTrace)
                    End Try

            End Select

            ' Any packet from a terminal resends one command still pending for it, to the address
            ' this packet came from. Exit For limits it to one per packet, and which entry comes
            ' first follows Hashtable enumeration order.
            If sendCmdList.Contains(tidImei) Then
                Dim sendHash As Hashtable = sendCmdList(tidImei)
                For Each de As DictionaryEntry In sendHash
                    RaiseEvent NeedSendToTerminal(de.Value, ip, port, de.Value)
                    Exit For
                Next
            End If


            ' Each frame that gets this far is logged with the command name and its full hex
            ' bytes.
            My.Application.Log.WriteEntry(String.Format("cmd:{4},{0},ip:{1},port:{2},entirePacket:{3}", tidImei, ip, port, BitConverter.ToString(entirePacket), System.Enum.GetName(GetType(EnumAppUdpCmd), cmd)))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "packetManager_RecEntirePacket:" & BitConverter.ToString(entirePacket))
        End Try
    End Sub
    ''' <summary>
    ''' Registers a passenger call and fans it out. A blacklisted number is rejected with 失败_已禁用 and
    ''' an unknown company with 当地无服务, both reported with index -2. Otherwise the company allocates
    ''' a call index and stores the order, RecTaxiCallMsg is raised, and nearby approved drivers
    ''' receive callInfoBytes plus the index. The recipients are then saved, and the caller is acked
    ''' with the index when isNeedSendToTerminal is True.
    ''' </summary>
    Public Sub BatchCallMsgAdd(ByVal tcm As ClassTaxiCallMsg, ByVal companyId As String, ByVal ip As String, ByVal port As Integer, ByVal _
                                tidImei As String, ByVal sm As ClassSendMsg, ByVal serialNo As UShort, ByVal deviceType As EnumAccessDeviceType, ByVal cuserType As EnumClientUserType, ByVal callInfoBytes As Byte(), ByVal isNeedSendToTerminal As Boolean)
        Try
            Dim callPhone As String = tcm.callPhone


            ' Hashtable's indexer returns Nothing for a missing key, so an unlisted phone passes
            ' the blacklist.
            Dim blackPhone As ClassTaxiCallPhoneBlack = blackPhoneHash(callPhone)
            If blackPhone Is Nothing Then
                My.Application.Log.WriteEntry(String.Format("判断{0}不是禁用叫车电话", callPhone))
                ' The company must exist among the database records; the in-memory company object
                ' below is looked up by tcm.companyID.
                Dim tax As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetClassByCompanyID(_databaseStr, companyId)

                If tax Is Nothing Then
                    My.Application.Log.WriteEntry(String.Format("{0}在系统中没有找到对应的邮编3,depLng:{1}, depLat:{2}, phoneNum:{3}", tcm.depAddr, tcm.depLng, tcm.depLat, callPhone))
                    Dim u As Integer = taxiCallMsgManager.Update(_databaseStr, -2, tcm.sn, tcm.depAddr)


                    If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.当地无服务, serialNo, "当地没有开通此服务", 0)
                    RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callInfoBytes, EnumTaxiCallAckResult.当地无服务, -2, deviceType)
                    Exit Try
                End If


                Dim listSM As List(Of ClassSendMsg)

                Dim aucm As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(tcm.companyID)
                ' Call indexes come from the company object, so an order is identified by company
                ' and index together.
                Dim callindex As UShort = aucm.GetNextCallIndex

                tcm.companyID = tax.companyID


                tcm.callID = callindex


                My.Application.Log.WriteEntry(String.Format("找到对应的企业信息，depAddr:{0}, depLng:{1}, depLat:{2}, phoneNum:{3},callIndex:{4},smLng:{5},smLat:{6}", tcm.depAddr, tcm.depLng, tcm.depLat, callPhone, callindex, sm.MyRecLongtitude, sm.MyRecLatitude))


                ' The order is stored before any driver is contacted, because grabs look it up by
                ' this index.
                aucm.AddCallHash(callindex, tcm, tidImei)

                RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callInfoBytes, EnumTaxiCallAckResult.已应答_成功确认, callindex, deviceType)

                Dim newDepLng As Decimal = tcm.depLng
                Dim newDepLat As Decimal = tcm.depLat

                ' Widens the search radius through 0.5, 0.7, 1 and 1.5 until at least 10 positions
                ' are found or the last radius is reached. If 0.5 finds 4, 0.7 finds 7 and 1 finds
                ' 12, the search stops at 1 with 12 candidates.
                listSM = aucm.GetSmListByDistance(newDepLng, newDepLat, 0.5)

                If listSM.Count < 10 Then

                    listSM = aucm.GetSmListByDistance(newDepLng, newDepLat, 0.7)
                    If listSM.Count < 10 Then
                        listSM = aucm.GetSmListByDistance(newDepLng, newDepLat, 1)
                        If listSM.Count < 10 Then
                            listSM = aucm.GetSmListByDistance(newDepLng, newDepLat, 1.5)
                        End If
                    End If


                    My.Application.Log.WriteEntry("定位终端数量12：" + listSM.Count.ToString)
                    listSM.Sort(Function(sm1, sm2) sm1.Distance < sm2.Distance)

                Else
                    listSM.Sort(Function(sm1, sm2) sm1.Distance < sm2.Distance)
                    My.Application.Log.WriteEntry("定位终端数量11：" + listSM.Count.ToString)
                End If
                ' Only drivers whose registration exists and is 审核通过 receive the call; the others
                ' are logged and skipped.
                Dim tidList As New List(Of String)
                For Each sm1 As ClassSendMsg In listSM

                    Dim userInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(sm1.MyTerminalID)
                    If Not userInfo Is Nothing AndAlso userInfo.reviewStatus = EnumReviewStatus.审核通过 Then
                        tidList.Add(sm1.MyTerminalID)
                        My.Application.Log.WriteEntry(String.Format("{0}审核通过,tidlist:{1}", sm1.MyTerminalID, tidList.Count))
                    Else
                        My.Application.Log.WriteEntry(String.Format("{0}审核未通过,tidlist:{1}", sm1.MyTerminalID, tidList.Count))
                    End If
                Next

                SendCallMsgToDriver(tidList, tcm, callInfoBytes, callindex)

                ' Saves the recipients on the stored order, which the grab and passenger-cancel
                ' cases later read to notify them.
                Dim auccm As ClassAndroidUdpClientCallMsg = aucm.GetCallHash(callindex)


                auccm.SaveDriverListSendedTo(callindex, tidList)

                ' The caller's ack is sent after the fan-out and carries the new call index.
                If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, serialNo, "", callindex)
            Else
                My.Application.Log.WriteEntry(String.Format("判断{0}是禁用叫车电话", callPhone))
                If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.失败_已禁用, serialNo, "叫车电话已禁止", 0)
                RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callInfoBytes, EnumTaxiCallAckResult.失败_已禁用, -2, deviceType)
                Exit Try

            End If


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchCallMsgAdd")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the overload above, for calls without raw packet bytes. The driver message is
    ''' built from tcm.ToBytes after the call index is set, and drivers are searched around sm's
    ''' position instead of the departure point.
    ''' </summary>
    Public Sub BatchCallMsgAdd(ByVal tcm As ClassTaxiCallMsg, ByVal companyId As String, ByVal ip As String, ByVal port As Integer, ByVal _
                                tidImei As String, ByVal sm As ClassSendMsg, ByVal serialNo As UShort, ByVal deviceType As EnumAccessDeviceType, ByVal cuserType As EnumClientUserType, ByVal isNeedSendToTerminal As Boolean)
        Try
            Dim phoneNum As String = tcm.callPhone
            ' Starts empty, so the rejection paths raise RecTaxiCallMsg with an empty byte array.
            Dim callMsgBytes As Byte() = {}


            Dim blackPhone As ClassTaxiCallPhoneBlack = blackPhoneHash(phoneNum)
            If blackPhone Is Nothing Then
                My.Application.Log.WriteEntry(String.Format("判断{0}不是禁用叫车电话", phoneNum))
                Dim tax As ClassTaxiCompanyInfo = taxiCompanyInfoManager.GetClassByCompanyID(_databaseStr, companyId)

                If tax Is Nothing Then
                    My.Application.Log.WriteEntry(String.Format("{0}在系统中没有找到对应的邮编3,depLng:{1}, depLat:{2}, phoneNum:{3}", tcm.depAddr, tcm.depLng, tcm.depLat, phoneNum))
                    Dim u As Integer = taxiCallMsgManager.Update(_databaseStr, -2, tcm.sn, tcm.depAddr)

                    If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.当地无服务, serialNo, "当地没有开通此服务", 0)
                    RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callMsgBytes, EnumTaxiCallAckResult.当地无服务, -2, deviceType)
                    Exit Try
                End If


                Dim listSM As List(Of ClassSendMsg)

                Dim aucm As ClassAndroidUdpCompany = companyManager.GetAndroidUdpComany(tcm.companyID)
                Dim callindex As UShort = aucm.GetNextCallIndex

                tcm.companyID = tax.companyID
                tcm.callID = callindex


                ' ToBytes is called only after companyID and callID have been assigned.
                callMsgBytes = tcm.ToBytes
                My.Application.Log.WriteEntry(String.Format("找到对应的企业信息，depAddr:{0}, depLng:{1}, depLat:{2}, phoneNum:{3},callIndex:{4}", tcm.depAddr, tcm.depLng, tcm.depLat, phoneNum, callindex))

                aucm.AddCallHash(callindex, tcm, tidImei)

                RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callMsgBytes, EnumTaxiCallAckResult.已应答_成功确认, callindex, deviceType)
                listSM = aucm.GetSmListByDistance(sm.MyRecLongtitude, sm.MyRecLatitude, 0.5)


                If listSM.Count < 10 Then

                    listSM = aucm.GetSmListByDistance(sm.MyRecLongtitude, sm.MyRecLatitude, 0.7)
                    If listSM.Count < 10 Then
                        listSM = aucm.GetSmListByDistance(sm.MyRecLongtitude, sm.MyRecLatitude, 1)
                        If listSM.Count < 10 Then
                            listSM = aucm.GetSmListByDistance(sm.MyRecLongtitude, sm.MyRecLatitude, 1.5)
                        End If
                    End If


                    My.Application.Log.WriteEntry("定位终端数量：" + listSM.Count.ToString)
                    listSM.Sort(Function(sm1, sm2) sm1.Distance < sm2.Distance)

                Else
                    listSM.Sort(Function(sm1, sm2) sm1.Distance < sm2.Distance)
                    My.Application.Log.WriteEntry("定位终端数量11：" + listSM.Count.ToString)
                End If

                Dim tidList As New List(Of String)
                For Each sm1 As ClassSendMsg In listSM

                    Dim userInfo As ClassTaxiCallUserinfo = taxiCallUserManager.GetDriverInfoByPhone(sm1.MyTerminalID)
                    If Not userInfo Is Nothing AndAlso userInfo.reviewStatus = EnumReviewStatus.审核通过 Then
                        tidList.Add(sm1.MyTerminalID)
                        My.Application.Log.WriteEntry(String.Format("{0}审核通过,tidlist:{1}", sm1.MyTerminalID, tidList.Count))
                    Else
                        My.Application.Log.WriteEntry(String.Format("{0}审核未通过,tidlist:{1}", sm1.MyTerminalID, tidList.Count))

                    End If
                Next

                SendCallMsgToDriver(tidList, tcm, callMsgBytes, callindex)


                Dim auccm As ClassAndroidUdpClientCallMsg = aucm.GetCallHash(callindex)


                auccm.SaveDriverListSendedTo(callindex, tidList)

                If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.已应答_成功确认, serialNo, "", callindex)
            Else
                My.Application.Log.WriteEntry(String.Format("判断{0}是禁用叫车电话", phoneNum))
                If isNeedSendToTerminal Then SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, ip, port, tidImei, deviceType, cuserType, EnumTaxiCallAckResult.失败_已禁用, serialNo, "叫车电话已禁止", 0)
                RaiseEvent RecTaxiCallMsg(Me, sm, tcm, callMsgBytes, EnumTaxiCallAckResult.失败_已禁用, -2, deviceType)
                Exit Try

            End If


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchCallMsgAdd")

        End Try
    End Sub


    ''' <summary>
    ''' Thread-pool entry point: unpacks the six-element array built by the order-finish case by
    ''' position and hands the values to BatchWriteHistoryData.
    ''' </summary>
    Public Sub BatchWriteHistoryDataThread(ByVal o As Object)
        Dim o1 As Object = o
        Dim companyID As String = o1(0)
        Dim callindex As UShort = o1(1)
        Dim auccm As ClassAndroidUdpClientCallMsg = o1(2)
        Dim fee As Decimal = o1(3)
        Dim listSM As List(Of ClassSendMsg) = o1(4)
        Dim distance As Decimal = o1(5)
        BatchWriteHistoryData(companyID, callindex, auccm, fee, listSM, distance)

    End Sub
    ''' <summary>
    ''' Stores one history route per order. It skips when the order is missing or a route with the
    ''' same call index, call phone and driver terminal already exists; otherwise it filters the
    ''' track points, packs them and inserts the record. Exceptions inside are logged rather than
    ''' thrown.
    ''' </summary>
    Public Sub BatchWriteHistoryData(ByVal companyID As String, ByVal callIndex As UShort, ByVal auccm As ClassAndroidUdpClientCallMsg, ByVal fee As Decimal, ByVal smList As List(Of ClassSendMsg), ByVal distance As Decimal)
        Try


            If auccm Is Nothing Then
                My.Application.Log.WriteEntry(String.Format("auccm is nothing companyID:{0}, callIndex:{1}, fee:{2}, smList.Count:{3}, distance:{4}", companyID, callIndex, fee, smList.Count, distance))
                Exit Try
            End If

            If historyRoadInfoManager Is Nothing Then
                My.Application.Log.WriteEntry("historyRoadInfoManager is nothing")
                Exit Try
            End If
            Dim hri As ClassHistoryRoadInfo = historyRoadInfoManager.GetClassByRoadNameTidVehicleno(_databaseStr, callIndex, auccm.callPhone, auccm.ackTid)

            If hri Is Nothing Then
                hri = New ClassHistoryRoadInfo
                Dim recPointsBytesList As Byte() = {}
                If Not smList Is Nothing Then
                    ' Four filters run in sequence over the track before packing; each one works
                    ' on the list returned by the previous one.
                    smList = FilterByAngle(smList)
                    smList = FilterByLng(smList)
                    smList = FilterByLat(smList)
                    smList = FilterByK(smList)
                    For Each sm As ClassSendMsg In smList

                        ' Each point is packed as eight bytes, longitude then latitude as 4-byte
                        ' singles, and appended to the growing array; three points give 24 bytes.
                        Dim recPointBytes(7) As Byte, currentPointArray As Byte()

                        currentPointArray = ConvertSingleToArray(sm.MyRecLongtitude)
                        Array.Copy(currentPointArray, 0, recPointBytes, 0, currentPointArray.Length)

                        currentPointArray = ConvertSingleToArray(sm.MyRecLatitude)
                        Array.Copy(currentPointArray, 0, recPointBytes, 4, currentPointArray.Length)
                        Dim lastArrayLength As Integer = recPointsBytesList.Length
                        Array.Resize(recPointsBytesList, recPointsBytesList.Length + recPointBytes.Length)
                        Array.Copy(recPointBytes, 0, recPointsBytesList, lastArrayLength, recPointBytes.Length)

                    Next
                    My.Application.Log.WriteEntry("smlist isnot nothing")
                End If

                With hri
                    .createDate = Now
                    .departure = auccm.depAddr
                    .destination = auccm.destAddr
                    .distance = distance
                    ' Duration in whole seconds between the order's start and end times.
                    .duration = DateDiff(DateInterval.Second, auccm.startTime, auccm.endTime)
                    .endDate = auccm.endTime
                    ' The route name joins company id, call index and call phone with hyphens:
                    ' company X1 and index 17 give X1-17- followed by the phone.
                    .roadName = auccm.companyID & "-" & callIndex & "-" & auccm.callPhone
                    .roadPoints = recPointsBytesList
                    .startDate = auccm.startTime
                    .terminalid = auccm.ackTid
                    .vehicleno = auccm.ackVno
                    .send_Company = auccm.companyID
                    .distanceInPrice = auccm.navDistance
                    .set_Price = fee
                    .goods_name = auccm.callPhone
                    .goods_description = auccm.passengerTid

                    .details = String.Format("{0},{1},{2},{3}", auccm.depLng, auccm.depLat, auccm.destLng, auccm.destLat)
                    .category_type = callIndex
                    .isBest = 0
                    My.Application.Log.WriteEntry("写入历史线路数据" + hri.ToString)
                End With
                historyRoadInfoManager.Insert(_databaseStr, hri)
            Else
                My.Application.Log.WriteEntry(String.Format("历史线路数据已存在,callIndex:{0},callPhone:{1},companyid:{2}", callIndex, auccm.callPhone, companyID))
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchWriteHistoryData" & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Four-byte pickup ack: the acked serial, then the call index, each from ConvertShortToArray.
    ''' </summary>
    Public Function GetPassengerOnCarAckBytes(ByVal callINdex As UShort, ByVal ackSerialNo As UShort) As Byte()
        Dim qdERBytes(3) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = ConvertShortToArray(callINdex)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        Return qdERBytes
    End Function

    ''' <summary>
    ''' Ten-byte finish ack for the driver: serial, call index, then distance and fee, each scaled
    ''' by 100, truncated by Int and encoded as six BCD digits. Distance 12.345 becomes 1234 and fee
    ''' 23.5 becomes 2350.
    ''' </summary>
    Public Function GetDDOverAckBytes(ByVal callINdex As UShort, ByVal ackSerialNo As UShort, ByVal distance As Decimal, ByVal fee As Decimal) As Byte()

        Dim qdERBytes(9) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = ConvertShortToArray(callINdex)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(distance * 100), 6, "GetDDOverAckBytes")

        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(fee * 100), 6, "GetDDOverAckBytes1")
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        Return qdERBytes

    End Function

    ''' <summary>
    ''' Builds the status-query reply: serial, call id, status byte, length-prefixed passenger id,
    ''' four 8-digit BCD coordinates scaled by 100000, then length-prefixed passenger phone, vehicle
    ''' number and driver phone. Returns Nothing if any step throws.
    ''' </summary>
    Public Function GetQueryDDAckBytes(ByVal serialNo As UShort, ByVal callID As UShort, ByVal orderStatus As EnumAppUdpCmd, ByVal passengerTid As String, ByVal departLng As Decimal, _
                                       ByVal departLat As Decimal, ByVal dstLng As Decimal, ByVal dstLat As Decimal, ByVal passengerPhone As String, ByVal driverPhone As String, ByVal vno As String) As Byte()
        Try


            Dim passengerTidBytes As Byte() = ConvertStringToArray(passengerTid)
            Dim passengerPhoneBytes As Byte() = ConvertStringToArray(passengerPhone)
            Dim vnoBytes As Byte() = ConvertStringToArray(vno)
            Dim driverPhoneBytes As Byte() = ConvertStringToArray(driverPhone)

            ' Size is 25 fixed bytes plus the four string lengths: 2+2+1+1 before the passenger
            ' id, 16 for the coordinates and three more length bytes.
            Dim qdresultBytes(6 + passengerTidBytes.Length + 4 + 4 + 4 + 4 + 1 + passengerPhoneBytes.Length + 1 + vnoBytes.Length + 1 + driverPhoneBytes.Length - 1) As Byte
            Dim index As Integer = 0
            Dim tempArray As Byte() = ConvertShortToArray(serialNo)
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length
            tempArray = ConvertShortToArray(callID)
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length

            ' The command enum is written as the status byte, so the status must have a value
            ' below 256.
            qdresultBytes(index) = orderStatus
            index += 1

            qdresultBytes(index) = passengerTidBytes.Length
            index += 1
            Array.Copy(passengerTidBytes, 0, qdresultBytes, index, passengerTidBytes.Length)
            index += passengerTidBytes.Length

            ' Coordinates are converted to Double, scaled and truncated: 116.12345 becomes
            ' 11612345.
            tempArray = GetBCDArray(Int(CType(departLng, Double) * 100000), 8, "GetQueryDDAckBytes")
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length
            tempArray = GetBCDArray(Int(CType(departLat, Double) * 100000), 8, "GetQueryDDAckBytes")
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length

            tempArray = GetBCDArray(Int(CType(dstLng, Double) * 100000), 8, "GetQueryDDAckBytes")
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length
            tempArray = GetBCDArray(Int(CType(dstLat, Double) * 100000), 8, "GetQueryDDAckBytes")
            Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
            index += tempArray.Length

            qdresultBytes(index) = passengerPhoneBytes.Length
            index += 1
            Array.Copy(passengerPhoneBytes, 0, qdresultBytes, index, passengerPhoneBytes.Length)
            index += passengerPhoneBytes.Length

            qdresultBytes(index) = vnoBytes.Length
            index += 1
            Array.Copy(vnoBytes, 0, qdresultBytes, index, vnoBytes.Length)
            index += vnoBytes.Length

            qdresultBytes(index) = driverPhoneBytes.Length
            index += 1
            Array.Copy(driverPhoneBytes, 0, qdresultBytes, index, driverPhoneBytes.Length)
            index += driverPhoneBytes.Length


            Return qdresultBytes
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetQueryDDAckBytes")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Eight-byte finish notice for the passenger: call index, distance and fee, without a serial,
    ''' with the same scaling as the ten-byte overload.
    ''' </summary>
    Public Function GetDDOverAckBytes(ByVal callINdex As UShort, ByVal distance As Decimal, ByVal fee As Decimal) As Byte()

        Dim qdERBytes(7) As Byte
        Dim index As Integer = 0

        Dim tempArray As Byte() = ConvertShortToArray(callINdex)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(distance * 100), 6, "GetDDOverAckBytes")

        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(fee * 100), 6, "GetDDOverAckBytes1")
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        Return qdERBytes

    End Function

    ''' <summary>
    ''' Three bytes: serial and a result byte. Cancel notices also reuse it with a call index and a
    ''' reason in those two places.
    ''' </summary>
    Public Function GetNormalAckBytes(ByVal serialNO As UShort, ByVal ackResult As EnumTaxiCallAckResult) As Byte()
        Dim qdERBytes(2) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = ConvertShortToArray(serialNO)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        qdERBytes(index) = ackResult
        Return qdERBytes
    End Function

    ''' <summary>
    ''' Three bytes sent to the drivers who lost a grab: call index and result.
    ''' </summary>
    Public Function GetQiangDanAckToOther(ByVal callINdex As UShort, ByVal ackResult As EnumTaxiCallAckResult) As Byte()
        Dim qdERBytes(2) As Byte
        Dim index As Integer = 0

        Dim tempArray As Byte() = ConvertShortToArray(callINdex)
        Array.Copy(tempArray, 0, qdERBytes, index, tempArray.Length)
        index += tempArray.Length
        qdERBytes(index) = ackResult
        Return qdERBytes
    End Function

    ''' <summary>
    ''' Grab ack layout: serial, result, call index, length-prefixed ASCII passenger id, 8-digit BCD
    ''' departure longitude and latitude, and length-prefixed ASCII passenger phone. Size is 15 plus
    ''' the two string lengths, so the failure acks with empty strings are 15 bytes.
    ''' </summary>
    Public Function GetQiangDanDriverAckBytes(ByVal qdResult As EnumTaxiCallAckResult, ByVal callIndex As UShort, ByVal akcSerialNo As UShort, ByVal passengerTid As String, ByVal passengerDepartLng As Decimal, _
                                        ByVal passengerDepartLat As Decimal, ByVal passengerPhone As String) As Byte()
        Dim passengerTidBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(passengerTid)
        Dim passengerPhoneBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(passengerPhone)
        Dim index As Integer = 0
        Dim qdresultBytes(6 + passengerTidBytes.Length + 4 + 4 + 1 + passengerPhoneBytes.Length - 1) As Byte
        Dim tempArray As Byte() = ConvertShortToArray(akcSerialNo)

        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length

        qdresultBytes(index) = qdResult
        index += 1

        tempArray = ConvertShortToArray(callIndex)
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length

        qdresultBytes(index) = passengerTidBytes.Length
        index += 1
        Array.Copy(passengerTidBytes, 0, qdresultBytes, index, passengerTidBytes.Length)
        index += passengerTidBytes.Length

        tempArray = GetBCDArray(Int(CType(passengerDepartLng, Double) * 100000), 8, "GetQiangDanDriverAckBytes")
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(CType(passengerDepartLat, Double) * 100000), 8, "GetQiangDanDriverAckBytes1")
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length


        qdresultBytes(index) = passengerPhoneBytes.Length
        index += 1
        Array.Copy(passengerPhoneBytes, 0, qdresultBytes, index, passengerPhoneBytes.Length)

        Return qdresultBytes
    End Function

    ''' <summary>
    ''' Grab result for the passenger: call index, length-prefixed vehicle number and driver id,
    ''' driver longitude and latitude in 8-digit BCD, and a length-prefixed driver phone. Size is 13
    ''' fixed bytes plus the three string lengths.
    ''' </summary>
    Public Function GetCallResultACKBytes(ByVal callIndex As UShort, ByVal ackVno As String, ByVal driverTid As String, ByVal driverPhone As String, ByVal driverSm As ClassSendMsg) As Byte()
        Dim ackVnoBytes As Byte() = ConvertStringToArray(ackVno)
        Dim driverTidBytes As Byte() = ConvertStringToArray(driverTid)
        Dim driverPhoneBytes As Byte() = ConvertStringToArray(driverPhone)

        Dim qdresultBytes(3 + ackVnoBytes.Length + 1 + driverTidBytes.Length + 4 + 4 + 1 + driverPhoneBytes.Length - 1) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = ConvertShortToArray(callIndex)
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length

        qdresultBytes(index) = ackVnoBytes.Length
        index += 1
        Array.Copy(ackVnoBytes, 0, qdresultBytes, index, ackVnoBytes.Length)
        index += ackVnoBytes.Length

        qdresultBytes(index) = driverTidBytes.Length
        index += 1
        Array.Copy(driverTidBytes, 0, qdresultBytes, index, driverTidBytes.Length)
        index += driverTidBytes.Length

        tempArray = GetBCDArray(Int(driverSm.MyRecLongtitude * 100000.0), 8, "")
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length
        tempArray = GetBCDArray(Int(driverSm.MyRecLatitude * 100000.0), 8, "")
        Array.Copy(tempArray, 0, qdresultBytes, index, tempArray.Length)
        index += tempArray.Length

        qdresultBytes(index) = driverPhoneBytes.Length
        index += 1
        Array.Copy(driverPhoneBytes, 0, qdresultBytes, index, driverPhoneBytes.Length)

        Return qdresultBytes
    End Function

    ''' <summary>
    ''' Queues transEntireData unchanged for tid under 转发数据转发.
    ''' </summary>
    Public Sub SendTransData(ByVal tid As String, ByVal deviceType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal transEntireData As Byte())
        Try
            SendCommandToTer(EnumAppUdpCmd.转发数据转发, transEntireData, tid, deviceType, userType)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendTransdata")
        End Try
    End Sub

    ''' <summary>
    ''' Appends the two-byte call index to the call bytes and queues the result for each driver,
    ''' using the call's source device type.
    ''' </summary>
    Public Sub SendCallMsgToDriver(ByVal tidList As List(Of String), ByVal tcm As ClassTaxiCallMsg, ByVal callInfoBytes As Byte(), ByVal callIndex As UShort)
        Try
            Dim callIndexBytes As Byte() = ConvertShortToArray(callIndex)
            Dim orgLength As Integer = callInfoBytes.Length
            ' Array.Resize allocates a new array and rebinds only this ByVal parameter, so the
            ' caller's array keeps its original length and content.
            Array.Resize(callInfoBytes, callInfoBytes.Length + 2)
            Array.Copy(callIndexBytes, 0, callInfoBytes, orgLength, callIndexBytes.Length)
            Dim sb As New System.Text.StringBuilder
            For Each tid As String In tidList


                ' Each driver gets its own frame and serial through SendCommandToTer, so each copy
                ' stays pending until acknowledged.
                SendCommandToTer(EnumAppUdpCmd.通知司机有乘客叫车, callInfoBytes, tid, tcm.callSrc, EnumClientUserType.汇联出租车)

                sb.Append("," + tid)

            Next
            My.Application.Log.WriteEntry(String.Format("给司机发送信息{0}, callindex:{1},tcm:{2}", sb.ToString, callIndex, tcm.ToString))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCallMsgToDriver")
        End Try
    End Sub

    ''' <summary>
    ''' Two-byte length prefix followed by the converted content; a 5-byte content gives a 7-byte
    ''' result.
    ''' </summary>
    Public Function GetSendMsgBytes(ByVal content As String) As Byte()
        Dim contentBytes As Byte() = ConvertStringToArray(content)

        Dim msgBytes(2 + contentBytes.Length - 1) As Byte
        Dim index As Integer = 0
        Dim contentLengthBytes As Byte() = ConvertShortToArray(contentBytes.Length)
        Array.Copy(contentLengthBytes, 0, msgBytes, index, contentLengthBytes.Length)
        index += contentLengthBytes.Length
        Array.Copy(contentBytes, 0, msgBytes, index, contentBytes.Length)
        Return msgBytes
    End Function

    ''' <summary>
    ''' Three strings, each prefixed with a two-byte length, in the order phone, departure,
    ''' destination.
    ''' </summary>
    Public Function GetPassengerVoiceCallMsgBytes(ByVal phone As String, ByVal depAddr As String, ByVal destAddr As String) As Byte()
        Dim depAddrBytes As Byte() = ConvertStringToArray(depAddr)
        Dim destAddrBytes As Byte() = ConvertStringToArray(destAddr)
        Dim phoneBytes As Byte() = ConvertStringToArray(phone)
        Dim msgBytes(2 + phoneBytes.Length + 2 + depAddrBytes.Length + 2 + destAddrBytes.Length - 1) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = ConvertShortToArray(phoneBytes.Length)
        Array.Copy(tempArray, 0, msgBytes, index, tempArray.Length)
        index += tempArray.Length
        Array.Copy(phoneBytes, 0, msgBytes, index, phoneBytes.Length)
        index += phoneBytes.Length

        tempArray = ConvertShortToArray(depAddrBytes.Length)
        Array.Copy(tempArray, 0, msgBytes, index, tempArray.Length)
        index += tempArray.Length
        Array.Copy(depAddrBytes, 0, msgBytes, index, depAddrBytes.Length)
        index += depAddrBytes.Length
        tempArray = ConvertShortToArray(destAddrBytes.Length)
        Array.Copy(tempArray, 0, msgBytes, index, tempArray.Length)
        index += tempArray.Length
        Array.Copy(destAddrBytes, 0, msgBytes, index, destAddrBytes.Length)
        index += destAddrBytes.Length
        Return msgBytes

    End Function


    ''' <summary>
    ''' Every outbound frame leaves through this event, and the host must send sendBytes to ip and
    ''' port. sender carries the same bytes as sendBytes.
    ''' </summary>
    Public Event NeedSendToTerminal(ByVal sender As Object, ByVal ip As String, ByVal port As Integer, ByVal sendBytes As Byte())

    ''' <summary>
    ''' Queued send: builds the frame with a fresh serial and stores it in sendCmdList under tid and
    ''' serial. It sends at once only when tm knows the terminal; otherwise it waits for the resend
    ''' triggered by that terminal's next packet.
    ''' </summary>
    Public Sub SendCommandToTer(ByVal cmd As EnumAppUdpCmd, ByVal content As Byte(), ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType)
        Try

            Dim sendSerialNo As UShort
            Dim escapedMsg As Byte() = Escape(tid, content, cmd, clientType, userType, sendSerialNo)

            ' The first queued command for a terminal creates its table. Entries stay until
            ' RemoveCmdBySerialNo removes them.
            If sendCmdList.ContainsKey(tid) Then
                Dim senHash As Hashtable = sendCmdList(tid)
                If Not senHash.ContainsKey(sendSerialNo) Then
                    senHash.Add(sendSerialNo, escapedMsg)
                End If
            Else
                Dim sHash As Hashtable = Hashtable.Synchronized(New Hashtable)

                sHash.Add(sendSerialNo, escapedMsg)

                sendCmdList.Add(tid, sHash)
            End If


            Dim terminal As ClassTerminalLoginInfo = tm.IsContainsTerminal(tid)


            If Not terminal Is Nothing Then
                RaiseEvent NeedSendToTerminal(escapedMsg, terminal.tIP, terminal.tPort, escapedMsg)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandToTer")

        End Try
    End Sub
    ''' <summary>
    ''' Pending commands, mapping terminal id to a table of serial number and escaped frame.
    ''' SaveCmdHash persists it and ReadCmdHash replaces it as a whole.
    ''' </summary>
    Private sendCmdList As Hashtable = Hashtable.Synchronized(New Hashtable)
    Public Sub SaveCmdHash()
        ModulePublicFunction.SaveMemFileFromHashtable(cmdHashFile, sendCmdList, "SaveCmdHash")
    End Sub
    ''' <summary>
    ''' The current table is kept when ReadMemFile2Hashtable returns Nothing.
    ''' </summary>
    Public Sub ReadCmdHash()
        Dim hash As Hashtable = ModulePublicFunction.ReadMemFile2Hashtable(cmdHashFile)
        If Not hash Is Nothing Then
            sendCmdList = hash
        End If
    End Sub
    ''' <summary>
    ''' Drops one pending command. Unknown terminal ids and serials are ignored, since the indexer
    ''' returns Nothing for a missing key.
    ''' </summary>
    Public Sub RemoveCmdBySerialNo(ByVal tid As String, ByVal ackSerialNo As UShort)
        Dim hash As Hashtable = sendCmdList(tid)
        If Not hash Is Nothing Then
            If hash.ContainsKey(ackSerialNo) Then
                hash.Remove(ackSerialNo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Frames a payload in the layout the parser reads: head, a new serial (also returned through
    ''' sendSerialNo), command, user type, device type, length-prefixed ASCII tid, two-byte content
    ''' length, content, one more byte, then end. Total size is 13 plus the tid and content lengths,
    ''' so an 11-character tid with 3 content bytes gives 27 bytes.
    ''' </summary>
    Public Function Escape(ByVal tid As String, ByVal content As Byte(), ByVal cmd As EnumAppUdpCmd, ByVal deviceType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByRef sendSerialNo As UShort) As Byte()
        Dim tidBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(tid)
        Dim escapedBytes(5 + tidBytes.Length + 2 + 1 + 2 + content.Length + 1 + 2 - 1) As Byte
        Dim index As Integer = 0
        Dim tempArray As Byte() = {}
        Array.Copy(headBytes, 0, escapedBytes, index, headBytes.Length)
        index += headBytes.Length
        ' Each frame draws a fresh serial, replies included; the serial being acknowledged travels
        ' inside the content.
        sendSerialNo = GetSerialNo()
        tempArray = ConvertShortToArray(sendSerialNo)
        Array.Copy(tempArray, 0, escapedBytes, index, tempArray.Length)
        index += tempArray.Length
        escapedBytes(index) = cmd
        index += 1
        escapedBytes(index) = userType
        index += 1
        escapedBytes(index) = deviceType
        index += 1
        escapedBytes(index) = tidBytes.Length
        index += 1
        Array.Copy(tidBytes, 0, escapedBytes, index, tidBytes.Length)
        index += tidBytes.Length
        tempArray = ConvertShortToArray(content.Length)
        Array.Copy(tempArray, 0, escapedBytes, index, tempArray.Length)
        index += tempArray.Length
        Array.Copy(content, 0, escapedBytes, index, content.Length)
        index += content.Length
        index += 1
        Array.Copy(endBytes, 0, escapedBytes, index, endBytes.Length)
        Return escapedBytes
    End Function

    ''' <summary>
    ''' Multimedia ack body: acked serial, result and a length-prefixed flag string, sent directly
    ''' to ip and port without queuing.
    ''' </summary>
    Public Sub SendCommandMultiMediaAckToTer(ByVal cmd As EnumAppUdpCmd, ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal result As EnumTaxiCallAckResult, ByVal ackSerialNo As UShort, ByVal multiMediaDir As String)
        Dim sendSerialNo As UShort
        Try
            Dim dirBytes As Byte() = ConvertStringToArray(multiMediaDir)
            Dim ackBytes(4 + dirBytes.Length - 1) As Byte
            Dim index As Integer = 0
            Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = result
            index += 1
            ackBytes(index) = dirBytes.Length
            index += 1
            Array.Copy(dirBytes, 0, ackBytes, index, dirBytes.Length)
            Dim escapedMsg As Byte() = Escape(tid, ackBytes, cmd, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandMultiMediaAckToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Call ack body: acked serial, result, call index and a length-prefixed reason, sent directly
    ''' to the given address without queuing.
    ''' </summary>
    Public Sub SendCommandCallMsgAckToTer(ByVal cmd As EnumAppUdpCmd, ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal result As EnumTaxiCallAckResult, ByVal ackSerialNo As UShort, ByVal failReason As String, ByVal callIndex As UShort)
        Dim sendSerialNo As UShort
        Try
            Dim failReasonBytes As Byte() = ConvertStringToArray(failReason)
            Dim ackBytes(6 + failReasonBytes.Length - 1) As Byte
            Dim index As Integer = 0
            Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = result
            index += 1
            tempArray = ConvertShortToArray(callIndex)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = failReasonBytes.Length
            index += 1
            Array.Copy(failReasonBytes, 0, ackBytes, index, failReasonBytes.Length)
            Dim escapedMsg As Byte() = Escape(tid, ackBytes, cmd, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandCallMsgAckToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Sends a prebuilt body directly to ip and port; the acked serial travels inside content,
    ''' where the callers' builders put it first.
    ''' </summary>
    Public Sub SendCommandAckToTer(ByVal cmd As EnumAppUdpCmd, ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal content As Byte(), ByVal ackSerialNo As UShort)
        Dim sendSerialNo As UShort
        Try
            Dim escapedMsg As Byte() = Escape(tid, content, cmd, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandAckToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Temporary-group notice body: operation byte, length-prefixed operator name, 4-byte group id
    ''' and length-prefixed group name.
    ''' </summary>
    Public Sub SendTempGroupChangeToTer(ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal oprMan As String, ByVal tempGroupId As Integer, ByVal tempGroupName As String, ByVal oprState As EnumDatabaseOprState)
        Dim sendSerialNo As UShort
        Try
            Dim oprManBytes As Byte() = ConvertStringToArray(oprMan)
            Dim groupNameBytes As Byte() = ConvertStringToArray(tempGroupName)
            Dim changeBytes(2 + oprManBytes.Length + 4 + 1 + groupNameBytes.Length - 1) As Byte
            Dim index As Integer = 0
            changeBytes(index) = oprState
            index += 1
            changeBytes(index) = oprManBytes.Length
            index += 1
            Array.Copy(oprManBytes, 0, changeBytes, index, oprManBytes.Length)
            index += oprManBytes.Length
            Dim tempArray As Byte() = ConvertInt32ToArray(tempGroupId)
            Array.Copy(tempArray, 0, changeBytes, index, tempArray.Length)
            index += tempArray.Length
            changeBytes(index) = groupNameBytes.Length
            index += 1
            Array.Copy(groupNameBytes, 0, changeBytes, index, groupNameBytes.Length)
            Dim escapedMsg As Byte() = Escape(tid, changeBytes, EnumAppUdpCmd.临时分组变化通知, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendTempGroupChangeToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Minimal three-byte ack: acked serial and result byte, sent directly.
    ''' </summary>
    Public Sub SendCommandAckToTer(ByVal cmd As EnumAppUdpCmd, ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal result As EnumTaxiCallAckResult, ByVal ackSerialNo As UShort)
        Dim sendSerialNo As UShort
        Try
            Dim ackBytes(2) As Byte
            Dim index As Integer = 0
            Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = result
            Dim escapedMsg As Byte() = Escape(tid, ackBytes, cmd, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandAckToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Direct send to a terminal tm knows, without queuing; nothing is sent when tm does not know
    ''' tid.
    ''' </summary>
    Public Sub SendCommandToTerDirect(ByVal cmd As EnumAppUdpCmd, ByVal content As Byte(), ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType)
        Dim sendSerialNo As UShort
        Try
            Dim terminal As ClassTerminalLoginInfo = tm.IsContainsTerminal(tid)
            If Not terminal Is Nothing Then
                Dim escapedMsg As Byte() = Escape(tid, content, cmd, clientType, userType, sendSerialNo)
                RaiseEvent NeedSendToTerminal(escapedMsg, terminal.tIP, terminal.tPort, escapedMsg)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandToTerDirect")
        End Try
    End Sub

    ''' <summary>
    ''' Direct send to an explicit address, regardless of tm.
    ''' </summary>
    Public Sub SendCommandToTerDirect(ByVal cmd As EnumAppUdpCmd, ByVal content As Byte(), ByVal ip As String, ByVal port As Integer, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType)
        Dim sendSerialNo As UShort
        Try
            Dim escapedMsg As Byte() = Escape(tid, content, cmd, clientType, userType, sendSerialNo)
            RaiseEvent NeedSendToTerminal(escapedMsg, ip, port, escapedMsg)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandToTerDirect")
        End Try
    End Sub

    ''' <summary>
    ''' Logs data packetManager rejected, but only when it passes isWriteLog True.
    ''' </summary>
    Private Sub packetManager_RecEntirePacketLog(ByVal sender As Object, ByVal entirePakcet As Array, ByVal isWriteLog As Boolean) Handles packetManager.RecEntirePacketLog
        If isWriteLog Then My.Application.Log.WriteEntry(String.Format("收到错误的数据包：{0}", BitConverter.ToString(entirePakcet)))
    End Sub

    ''' <summary>
    ''' When companyManager reports a timed-out call, the passenger terminal is told 超时无应答 with
    ''' serial 0 and the call id. This goes through the direct path, so a terminal tm does not know
    ''' receives nothing.
    ''' </summary>
    Private Sub companyManager_NeedSendTimeOutEvent(ByVal sender As Object, ByVal cm As ClassAndroidUdpClientCallMsg, ByVal companyID As String) Handles companyManager.NeedSendTimeOutEvent
        Try
            SendCommandCallMsgAckToTer(EnumAppUdpCmd.应答乘客呼叫出租车, cm.passengerTid, EnumAccessDeviceType.网约车安卓乘客端, EnumClientUserType.汇联出租车, EnumTaxiCallAckResult.超时无应答, 0, "超时无应答", cm.callID)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "companyManager_NeedSendTimeOutEvent")
        End Try
    End Sub

    ''' <summary>
    ''' Ack addressed by terminal id: same body as the address overload, handed to
    ''' SendCommandToTerDirect.
    ''' </summary>
    Public Sub SendCommandCallMsgAckToTer(ByVal cmd As EnumAppUdpCmd, ByVal tid As String, ByVal clientType As EnumAccessDeviceType, ByVal userType As EnumClientUserType, ByVal result As EnumTaxiCallAckResult, ByVal ackSerialNo As UShort, ByVal failReason As String, ByVal callIndex As UShort)
        Try
            Dim failReasonBytes As Byte() = ConvertStringToArray(failReason)
            Dim ackBytes(6 + failReasonBytes.Length - 1) As Byte
            Dim index As Integer = 0
            Dim tempArray As Byte() = ConvertShortToArray(ackSerialNo)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = result
            index += 1
            tempArray = ConvertShortToArray(callIndex)
            Array.Copy(tempArray, 0, ackBytes, index, tempArray.Length)
            index += tempArray.Length
            ackBytes(index) = failReasonBytes.Length
            index += 1
            Array.Copy(failReasonBytes, 0, ackBytes, index, failReasonBytes.Length)
            SendCommandToTerDirect(cmd, ackBytes, tid, clientType, userType)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCommandCallMsgAckToTer")
        End Try
    End Sub

    ''' <summary>
    ''' Terminal login registry. BatchPosition and the login case refresh it, and the send helpers
    ''' read terminal addresses from it.
    ''' </summary>
    Private tm As New ClassTerminalLoginInfoManager
    Public Function GetTm() As ClassTerminalLoginInfoManager
        Return tm
    End Function

    ''' <summary>
    ''' Holds the per-company order tables and call-index counters; its NeedSendTimeOutEvent is
    ''' handled above.
    ''' </summary>
    Public WithEvents companyManager As New ClassAndroidUdpCompanyManager

    ''' <summary>
    ''' Persists and restores the company state through companyManager.
    ''' </summary>
    Public Sub SaveCompanyHash()
        companyManager.SaveHash()
    End Sub
    Public Sub ReadCompanyHash()
        companyManager.ReadHash()

    End Sub


    ''' <summary>
    ''' Reads the fixed 24-byte position block at i and advances i ByRef. The block is a 7-byte BCD
    ''' time, 4-byte BCD longitude and latitude scaled by 100000, a 2-byte BCD speed scaled by 10,
    ''' 2-byte altitude, GPS validity byte, 2-byte heading, load flag and voltage byte. It then
    ''' refreshes tm with the sender's address and position.
    ''' </summary>
    Public Function BatchPosition(ByRef i As Integer, ByVal tidIMEI As String, ByVal entirePacket As Byte(), ByVal ip As String, ByVal port As Integer) As ClassSendMsg

        Dim posw As New ClassSendMsg

        With posw
            .MyTerminalID = tidIMEI
            .SystemTime = Now

            .MyRecDate = GetDateFromBCDStr(entirePacket, i)
            i += 7
            .MyRecLongtitude = CType(GetBCDStr(entirePacket, 4, i), Double) / 100000
            i += 4
            .MyRecLatitude = CType(GetBCDStr(entirePacket, 4, i), Double) / 100000
            i += 4
            ' Speed digits 0603 give 60.3, stored as the byte 60; CByte rounds, and a scaled value
            ' above 255 throws.
            .MyRecSpeed = CByte(CType(GetBCDStr(entirePacket, 2, i), Double) / 10)
            i += 2
            .altitude = GetShortFromByteArray(entirePacket, i)
            i += 2
            .IsValideGpsInfo = entirePacket(i)
            i += 1
            ' A negative heading is stored as 0.
            Dim recAngel As Short = GetShortFromByteArray(entirePacket, i)
            If recAngel < 0 Then
                .MyRecAngel = 0
            Else
                .MyRecAngel = recAngel
            End If
            i += 2
            .IsLoadOn = entirePacket(i)

            .MyRemoteHostIP = ip
            .MyRemotePort = port
            i += 1

            ' The voltage byte is divided by 100: 125 gives 1.25.
            .voltage = CType(entirePacket(i) / 100, Decimal)
            i += 1


            .MySendInfoSeq = 0
            .MyProtocolNo = AckInfo.RecIntervalPosition
        End With


        tm.UpDateVehicle(tidIMEI, ip, port, Nothing, posw.IsValideGpsInfo, EnumTerminalLoginMode.定位更新, CStr(posw.MyRecLongtitude), posw.MyRecLatitude)

        Return posw
    End Function
    ''' <summary>
    ''' Text listing: one count line, then one terminal id per line, each followed by a comma.
    ''' </summary>
    Public Function GetLoginTerminalList() As String

        Dim sb As New Text.StringBuilder
        sb.AppendLine("共计:" + CType(tm.GetTerminalCount, String))

        For Each t As ClassTerminalLoginInfo In tm.GetTerminalList
            sb.AppendLine(String.Format("{0},", t.terminalID))
        Next
        Return sb.ToString
    End Function

End Class
End Namespace
