Imports System.Text
Namespace GBPlatform
''' <summary>
''' Holds the link state for one peer platform: the main and slave connections, the verify code, the
''' header identity (CenterID and Ekey), one shared send serial number and the per-connection
''' receive remainders. Every outgoing frame goes through BatchSendMsg. Incoming bytes enter through
''' BatchRecMsg, reach the parser, and come back through its RecEntirePacket event to
''' batchRecMsgUpPlatForm_RecEntirePacket. That handler answers link-control messages itself and
''' raises events for business messages. Video requests are checked against two authorize codes that
''' generatePwdTimer replaces.
''' </summary>
Public Class ClassGBUPFLinkManager

    ''' <summary>
    ''' Main link connection. Video acks, platform info acks, vehicle-added replies and the
    ''' authorize announcement are all sent on it. After a verified DOWN_DISCONNECT request closes
    ''' the slave link, the slave field is pointed at this same object.
    ''' </summary>
    Private mainLinkTITCP As TITCP
    Public Sub SetMainLinkTcp(itcp As TITCP)
        mainLinkTITCP = itcp
    End Sub
    ''' <summary>
    ''' Slave link connection. It is replaced by the connection that carried a successful
    ''' DOWN_CONNECT_REQ. Link-test replies and disconnect replies use it, and after a verified
    ''' disconnect it falls back to the main link object.
    ''' </summary>
    Private slaveLinkTITCP As TITCP
    Public Sub SetSlaveLinkTcp(itcp As TITCP)
        slaveLinkTITCP = itcp
    End Sub
    ''' <summary>
    ''' Verify code that incoming DOWN_CONNECT_REQ and DOWN_DISCONNECT requests must match. Init
    ''' sets it. Every UP_CONNECT_RSP then overwrites it with bytes 1 to 4 of that response, so a
    ''' later login from the peer is checked against the most recently received value, not the one
    ''' given to Init.
    ''' </summary>
    Private _upPlatFormLinkVerifyCode As UInt32

    ''' <summary>
    ''' Its TimeArrial event drives generatePwdTimer_TimeArrial, which replaces both authorize codes
    ''' below and announces the new pair on the main link.
    ''' </summary>
    Private WithEvents generatePwdTimer As New ClassExcuteOnTime(23, Nothing)  'need to generate password every day
    ''' <summary>
    ''' Both codes start as random 64-character strings when the object is built, so video requests
    ''' can be checked before the timer first fires. An incoming video request passes when its
    ''' 64-byte code field equals either this code or crossAreaAuthorizeCode; the two are
    ''' interchangeable in every check.
    ''' </summary>
    Dim currentAreaAuthorizeCode As String = ModulePublicFunction.GenerateRandomString(64)  'password pass in current area
    Dim crossAreaAuthorizeCode As String = ModulePublicFunction.GenerateRandomString(64) 'password pass in cross area
    ''' <summary>
    ''' Video platform id written into the authorize announcement. The announcement buffer is 141
    ''' bytes: a 2-byte value and two 64-byte codes take 130 of them, which leaves exactly 11 bytes
    ''' for this id's encoded form.
    ''' </summary>
    Private _videoPlatformId As String = ""
    ''' <summary>
    ''' Address and port placed in successful real-video and playback startup acks; a failed
    ''' playback ack sends a blank address and port 0 instead.
    ''' </summary>
    Private _videoServerIP As String = ""
    Private _videoServerPort As Integer
    ''' <summary>
    ''' When True, BatchSendMsg logs every escaped frame and the packet handler logs every received
    ''' packet as hex. With photo, travel or e-waybill bodies these log entries can be large.
    ''' </summary>
    Private _writeLog As Boolean = False
    Private _systemUserinfo As ClassUserInfo
    ''' <summary>
    ''' Vehicle table handed to ModuleFuctions.GetVehicleInfoByVno for driver info, e-waybill and
    ''' vehicle-added replies. The vehicle-added branch logs its Count when a plate is missing, so
    ''' it must be set through Init before such messages arrive.
    ''' </summary>
    Private _vehicleInfoHash As Hashtable
    ''' <param name="upPlatformLinkVerifyCode">verify code assigend by up platform</param>
    Public Sub Init(mainLinkTcp As TITCP, slaveLinkTcp As TITCP, upPlatformLinkVerifyCode As UInt32, systemUserinfo As ClassUserInfo, vehicleInfoHash As Hashtable, videoPlatformId As String, videoServerIp As String,
               videoServerPort As Integer, writeLog As Boolean)
        ' Init replaces both link connections, the verify code and the video settings. It leaves
        ' the keep-alive TITCP field and its timer alone; those are set only through SetProperty.
        ' Calling Init again simply overwrites everything it sets.
        mainLinkTITCP = mainLinkTcp
        slaveLinkTITCP = slaveLinkTcp
        _upPlatFormLinkVerifyCode = upPlatformLinkVerifyCode
        _videoPlatformId = videoPlatformId
        _systemUserinfo = systemUserinfo
        ' Only the reference is stored, so vehicles the owner later adds to or removes from this
        ' Hashtable are seen by subsequent lookups.
        _vehicleInfoHash = vehicleInfoHash
        _videoServerIP = videoServerIp
        _videoServerPort = videoServerPort
        _writeLog = writeLog
    End Sub
    ''' <summary>
    ''' Backing field for SendUpSerialNo. Every sender passes the property ByRef into BatchSendMsg,
    ''' and VB copies the updated value back into the property after the call. One counter is
    ''' therefore shared by all outgoing messages, whichever link they go out on.
    ''' </summary>
    Dim sendUpSerialNoValue As UInt32
    ''' <summary>
    ''' 主链路发送消息序列号
    ''' </summary>
    Public Property SendUpSerialNo As UInt32
        Get
            Return sendUpSerialNoValue
        End Get
        Set(value As UInt32)
            sendUpSerialNoValue = value
        End Set
    End Property
    Dim centerIDValue As UInt32
    ''' <summary>
    ''' 接入码，平台唯一标识，和my_BusinessProcessLibrary.ClassConstVar.PLATFORM_MSG_OFFSET.之可以标识消息来自上级平台和下级平台
    ''' </summary>
    Public Property CenterID As UInt32
        Get
            Return centerIDValue
        End Get
        Set(value As UInt32)
            centerIDValue = value
        End Set
    End Property
    Dim ekeyValue As UInt32
    ''' <summary>
    ''' 通信密钥
    ''' </summary>
    Public Property Ekey As UInt32
        Get
            Return ekeyValue
        End Get
        Set(value As UInt32)
            ekeyValue = value
        End Set
    End Property
    ''' <summary>
    ''' Frames one message body and sends it on itcp. The header carries the message id, the current
    ''' serial, CenterID, the no-encryption flag, Ekey and the body length. ModuleUpPlatform then
    ''' escapes header plus body into the wire packet. The serial stamped into this header is the
    ''' value passed in; it is advanced only after Send returns.
    ''' </summary>
    Public Sub BatchSendMsg(msgId As GBUpPlatFormDataType, msgBody() As Byte, itcp As TITCP, ByRef sendSerialNo As UInt32)
        Try
            ' The two zero arguments sit between Ekey and the body length; the header length field
            ' is computed from msgBody as given, before any escaping.
            Dim header() As Byte = ModuleUpPlatform.BatchMsgHeadCombinUpPlatForm(msgId, sendSerialNo, Me.CenterID, EnumGBIsEncrypt.无加密, Me.Ekey, 0, 0, msgBody.Length)
            Dim telEsc() As Byte = ModuleUpPlatform.GetEscapeBasicPacketUpPlatform(header, msgBody)
            ' Send comes before the counter update. A send that throws skips the increment and
            ' lands in the Catch, so the next frame reuses the same serial.
            itcp.Send(telEsc)
            If _writeLog Then
                ' The logged bytes are the escaped packet as it went out, not the raw body, so
                ' they include the header and any escape sequences.
                My.Application.Log.WriteEntry(String.Format("send cmd:{0},data:{1}", System.Enum.GetName(GetType(GBUpPlatFormDataType), msgId), BitConverter.ToString(telEsc)))
            End If
            ' 2 ^ 16 is a Double, so the comparison is against 65536. A serial of 65535 becomes
            ' 65536. The next call finds 65536 not below the limit and wraps it to 0, so the
            ' counter runs from 0 to 65536 inclusive.
            If sendSerialNo < (2 ^ 16) Then
                sendSerialNo = sendSerialNo + 1
            Else
                sendSerialNo = 0
            End If
        Catch ex As Exception
            ' Exceptions from framing or sending stop here and are only logged. None of the
            ' callers can tell that a frame was not sent.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendMsg")
        End Try
    End Sub
    ''' <summary>
    ''' Stream parser for this link. It splits accumulated bytes into whole packets, and its
    ''' RecEntirePacket and RecErrorPacket events are handled further down in this class.
    ''' </summary>
    Private WithEvents batchRecMsgUpPlatForm As New ClassRecMsgUpPlatForm
    ''' <summary>
    ''' Leftover bytes of an unfinished packet, keyed by the connection object they came from.
    ''' Partial frames from the main and slave links are kept apart this way and never merged.
    ''' </summary>
    Private remainBytesHash As New Hashtable
    ''' <summary>
    ''' Copied from the latest BatchRecMsg call and read in the packet handler's Else branch.
    ''' Packets are routed by whatever value the most recent call supplied, even if that call came
    ''' from another connection.
    ''' </summary>
    Dim _isTransitVideoEnabled As Boolean
    ''' <summary>
    ''' Entry point for raw socket data. Bytes held over for this connection are placed in front of
    ''' the new chunk, and the parser consumes every whole packet in the combined buffer. Whatever
    ''' array NeedListen refers to afterwards becomes the remainder for the next call. Example: with
    ''' 10 bytes held and 50 arriving, the parser sees 60 bytes in arrival order.
    ''' </summary>
    Public Sub BatchRecMsg(recData() As Byte, itcp As TITCP, isTransitVideoEnabled As Boolean, dataRecSrc As String)
        Try
            _isTransitVideoEnabled = isTransitVideoEnabled
            ' A connection seen for the first time has no entry, so the lookup gives Nothing and
            ' the chunk is used as it arrived.
            Dim NeedListen() As Byte = remainBytesHash(itcp)
            If NeedListen IsNot Nothing Then recData = NeedListen.Concat(recData).ToArray
            ' Starts the remainder slot as a fresh empty array for the parser to fill. The old
            ' remainder has already been merged into recData and must not be carried over a second
            ' time.
            ReDim NeedListen(-1)
            batchRecMsgUpPlatForm.BatchRecEntirePacket(recData, NeedListen, itcp, dataRecSrc)
            ' The entry is written even when empty, so a connection that has delivered only whole
            ' packets keeps an empty remainder rather than a stale one.
            remainBytesHash(itcp) = NeedListen
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassUPFLinkManager_BatchRecMsg")
        End Try
    End Sub
#Region "类构造和析构函数"
    ''' <summary>
    ''' CenterID and Ekey go into every frame header built by BatchSendMsg. The constructor sets
    ''' them before any other member can send, and changing either property later affects every
    ''' following frame.
    ''' </summary>
    Sub New(myCenterID As UInt32, myEKey As UInt32)
        CenterID = myCenterID
        Ekey = myEKey
    End Sub
#End Region '类构造和析构函数
#Region "链路管理函数组"
    ''' <summary>
    ''' 从链路向上级平台主链路发起登录请求
    ''' </summary>
    Public Sub Batch_Send_UP_Connect_Req(userID As UInt32, pwd As String, down_Link_IP As String, down_Link_Port As UInt16, ITCP As TITCP, writeLog As Boolean)
        Try
            ' The body is 46 bytes: a 4-byte user id, an 8-byte password, a 32-byte address and a
            ' 2-byte port, written in that order. The fixed total assumes each conversion returns
            ' exactly its field width; a longer result makes a later copy overrun the buffer.
            Dim b(46 - 1) As Byte
            Dim index As Integer = 0
            '用户名	    4	整数	
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertInt32ToArray(userID)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '密码	        8	字符=base64(md5(明文)) 
            itemdata = ModulePacket.ConvertStringToArray(pwd, 8)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '下级平台从链路IP地址	    32	字符串	主链路使用，主链路进行数据交换时直接对从链路进行通讯，采用Big-Endian格式 
            '当输入IP位数小于32时，其余位需补“0X00” 
            itemdata = ModulePacket.ConvertStringToArray(down_Link_IP, 32)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '下级平台从链路端口          2	无符号短整数	主链路使用，主链路进行数据交换时直接对从链路进行通讯，采用Big-Endian格式 
            itemdata = ModulePacket.ConvertShortToArray(down_Link_Port)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            ' The reply comes back as UP_CONNECT_RSP. The packet handler reads its verify code
            ' into _upPlatFormLinkVerifyCode, which later DOWN_CONNECT_REQ messages are checked
            ' against.
            BatchSendMsg(GBUpPlatFormDataType.UP_CONNECT_REQ, b, ITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_UP_Connect_Req")
        End Try
    End Sub
    Public Sub Batch_Send_Up_Disconnect_Req(userID As UInt32, pwd As String, itcp As TITCP)
        Try
            ' The body is 12 bytes: the same user id and 8-byte password fields that open the
            ' connect request, with no address or port.
            Dim b(12 - 1) As Byte
            Dim index As Integer = 0
            '用户名	    4	整数	
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertInt32ToArray(userID)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '密码	        8	字符=base64(md5(明文)) 
            itemdata = ModulePacket.ConvertStringToArray(pwd, 8)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_DISCONNECT_Req, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Disconnect_Req")
        End Try
    End Sub
    ''' <summary>
    ''' Keep-alive timer. It has no interval and does not run until a SetProperty overload
    ''' configures it. After that, each Elapsed sends UP_LINKTEST_REQ on the TITCP field, not on the
    ''' main link field.
    ''' </summary>
    Private WithEvents myTimerValue As New System.Timers.Timer
    ''' <summary>
    ''' Connection used only by the keep-alive timer. The default instance is replaced by
    ''' SetProperty and is independent of the main and slave fields that Init sets.
    ''' </summary>
    Private TITCP As New TITCP("ClassUpFlinkManager")
    ''' <summary>
    ''' Stores the keep-alive connection and starts a link test every 10 seconds (1000 × 10 ms).
    ''' Calling it again only swaps the connection and restarts the same timer, so only one
    ''' keep-alive runs at a time.
    ''' </summary>
    Public Sub SetProperty(TITCP As TITCP)
        Try
            Me.TITCP = TITCP
            With myTimerValue
                .Interval = 1000 * 10
                .Enabled = True
                .Start()
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRecMsgClient_New")
        End Try
    End Sub
    ''' <summary>
    ''' 设置链路保持消息发送间隔
    ''' </summary>
    ''' <param name="TITCP">itcp</param>
    ''' <param name="interval">发送间隔，单位为毫秒</param>
    Public Sub SetProperty(TITCP As TITCP, interval As Integer)
        ' Same as the other overload, but with a caller-chosen interval in milliseconds.
        ' System.Timers.Timer rejects an interval of zero or less with an exception. That
        ' exception is caught and logged, and the timer keeps its previous interval and state.
        Try
            Me.TITCP = TITCP
            With myTimerValue
                .Interval = interval
                .Enabled = True
                .Start()
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRecMsgClient_New")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread at each interval and always targets the connection stored by
    ''' SetProperty. Frames it sends take serials from the same counter as every other sender.
    ''' </summary>
    Private Sub myTimerValue_Elapsed(sender As System.Object, e As System.Timers.ElapsedEventArgs) Handles myTimerValue.Elapsed

        Batch_Send_Up_Linktest_Req(Me.TITCP)
    End Sub
    Public Sub Batch_Send_Up_Linktest_Req(itcp As TITCP)
        Try
            ' Declaring one byte and then resizing to zero leaves an empty body, so the frame is a
            ' header only. The same pattern gives the empty bodies of the other acknowledgement
            ' senders below.
            Dim b(1 - 1) As Byte
            Array.Resize(b, 0) '无消息体
            BatchSendMsg(GBUpPlatFormDataType.UP_LINKTEST_REQ, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Linktest_Req")
        End Try
    End Sub
    ''' <summary>
    ''' A link-test response changes no state here; its arrival is only logged by the packet
    ''' handler.
    ''' </summary>
    Public Sub Batch_Rec_Up_LinkTest_Rsp(mc As MsgContentPlatform)
        Try
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_Up_LinkTest_Rsp")
        End Try
    End Sub
    ''' <summary>
    ''' The body is one byte holding the reason value, sent as UP_DISCONNECT_INFOR.
    ''' </summary>
    Public Sub Batch_Slave_Send_up_Disconnect_inform(itcp As TITCP, disconnectReason As EnumGBUPPlatformDisConnectInform)
        Try
            Dim b(1 - 1) As Byte
            b(0) = disconnectReason
            BatchSendMsg(GBUpPlatFormDataType.UP_DISCONNECT_INFOR, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Send_up_Disconnect_inform")
        End Try
    End Sub

    ''' <summary>
    ''' Same one-byte layout as the disconnect inform, carrying the close reason under
    ''' UP_CLOSELINK_INFORM.
    ''' </summary>
    Public Sub Batch_Slave_Send_UP_CloseLink_Inform(itcp As TITCP, closeReason As EnumGBUpPlatformCloseLinkeInfom)
        Try
            Dim b(1 - 1) As Byte
            b(0) = closeReason
            Me.BatchSendMsg(GBUpPlatFormDataType.UP_CLOSELINK_INFORM, b, itcp, Me.SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Send_UP_CloseLink_Inform")
        End Try
    End Sub
    ''' <summary>
    ''' 从链路收到下级平台的登录请求后，对请求进行解析并进行相应处理
    ''' </summary>
    ''' <param name="oriVerifyCode">自己产生的verifycode</param>
    Public Function Batch_Slave_Rec_Down_Connect_Req(mc As MsgContentPlatform, oriVerifyCode As UInt32, slaveItcp As TITCP) As EnumGBDownPlatformConnectRsp
        ' Reads the first 4 bytes of the body as the peer's verify code and compares it with
        ' oriVerifyCode. The result is both sent back on slaveItcp and returned, so the handler
        ' can adopt that connection only on success. If reading throws, no reply is sent and the
        ' function returns the enum's default value.
        Try
            Dim dwVerifyCode As UInt32
            dwVerifyCode = ModulePacket.GetDWordFromByte(mc.Msgbody, 0)
            If dwVerifyCode = oriVerifyCode Then
                'CONNECT_RSP:result=VERIFY_CODE_2=0x01	         1	无符号整数	
                '成功 （VerifyCode 以登录 HN 时的 VerifyCode 为准，自动覆盖保存，以便重连时用）
                Batch_Slave_Send_Down_Connect_Rsp(slaveItcp, EnumGBDownPlatformConnectRsp.成功)
                ' The success reply has already gone out before the caller sees this value.
                Return EnumGBDownPlatformConnectRsp.成功
            Else
                'CONNECT_RSP:result=0x02	         1	无符号整数	
                'VERIFY_CODE 不匹配 （VerifyCode = 0 时，并且不等于前一次保存的值）
                Batch_Slave_Send_Down_Connect_Rsp(slaveItcp, EnumGBDownPlatformConnectRsp.VERIFYCODE错误)
                ' A mismatch is also answered, so the peer learns why its login failed; the caller
                ' leaves the slave link unchanged in this case.
                Return EnumGBDownPlatformConnectRsp.VERIFYCODE错误
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Connect_Req")
        End Try
    End Function
    ''' <summary>
    ''' 收到登录请求后，向上级平台回复是否顺利流程处理的应答
    ''' </summary>
    ''' <param name="connectResult">下级平台连接结果类型</param>
    Public Sub Batch_Slave_Send_Down_Connect_Rsp(slaveItcp As TITCP, connectResult As EnumGBDownPlatformConnectRsp)
        Try
            ' The body is one byte holding the result. It goes on whichever connection the caller
            ' passes, which for a login is the connection the request arrived on.
            Dim b(1 - 1) As Byte
            'CONNECT_RSP:result=VERIFY_CODE_2=0x01	         1	无符号整数	
            '成功 （VerifyCode 以登录 HN 时的 VerifyCode 为准，自动覆盖保存，以便重连时用）
            b(0) = connectResult
            Me.BatchSendMsg(GBUpPlatFormDataType.DOWN_CONNECT_RSP, b, slaveItcp, Me.SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Send_Down_Connect_Rsp")
        End Try
    End Sub
    ''' <summary>
    ''' 从链路收到从下级平台发来的注销请求后，对请求进行解析并进行相应处理
    ''' </summary>
    ''' <param name="oriVerifyCode">自己手头的verifyxcode</param>
    Public Function Batch_Slave_Rec_Down_Disconnect_Req(mc As MsgContentPlatform, slaveITcp As TITCP, oriVerifyCode As UInt32) As Boolean
        ' Answers only when the 4-byte code matches: it sends an empty DOWN_DISCONNECT_RSP and
        ' returns True so the caller can close the link. A mismatch sends nothing and returns
        ' False, and so does a read failure.
        Try
            Dim dwVerifyCode As UInt32
            dwVerifyCode = ModulePacket.GetDWordFromByte(mc.Msgbody, 0)
            If dwVerifyCode = oriVerifyCode Then
                Dim b(1 - 1) As Byte
                Array.Resize(b, 0) '无消息体
                BatchSendMsg(GBUpPlatFormDataType.DOWN_DISCONNECT_RSP, b, slaveITcp, SendUpSerialNo)
                Return True
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Disconnect_Req")
        End Try
        ' Reached after a mismatch or after a logged exception; both look the same to the caller.
        Return False
    End Function
    ''' <summary>
    ''' 从链路收到从下级平台发来的心跳请求后，对请求进行解析并进行相应处理
    ''' </summary>
    Public Sub Batch_Slave_Rec_Down_LinkTest_Req(mc As MsgContentPlatform, slaveItcp As TITCP)
        'down_linktest_rsp没有数据体
        Try
            ' The request body is never read. Any link-test request gets an empty
            ' DOWN_LINKTEST_RSP on the given connection.
            Dim b(1 - 1) As Byte
            Array.Resize(b, 0) '无消息体
            BatchSendMsg(GBUpPlatFormDataType.DOWN_LINKTEST_RSP, b, slaveItcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_LinkTest_Req")
        End Try
    End Sub
    ''' <summary>
    ''' Overload for callers without a parsed message. It sends the same empty response on the given
    ''' connection.
    ''' </summary>
    Public Sub Batch_Slave_Rec_Down_LinkTest_Req(slaveItcp As TITCP)
        'down_linktest_rsp没有数据体
        Try
            Dim b(1 - 1) As Byte
            Array.Resize(b, 0) '无消息体
            BatchSendMsg(GBUpPlatFormDataType.DOWN_LINKTEST_RSP, b, slaveItcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_LinkTest_Req")
        End Try
    End Sub
    ''' <summary>
    ''' 使用从链路主动向对端从链路发起登录请求时，接收到注销指令的，直接断开从链路的TCP连接
    ''' </summary>
    Public Function Batch_Rec_Down_Disconnect_Inform(mc As MsgContentPlatform) As EnumGBDownPlatformDisconnectInform
        ' Byte 0 of the body is the reason. It is logged by enum name and returned. An empty body
        ' throws; that is logged and the caller receives the enum's default value.
        Try
            Dim disconnectReason As EnumGBDownPlatformDisconnectInform
            disconnectReason = mc.Msgbody(0)
            My.Application.Log.WriteEntry(System.Enum.GetName(GetType(EnumGBDownPlatformDisconnectInform), disconnectReason), TraceEventType.Information)
            Return disconnectReason
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_Down_Disconnect_Inform")
        End Try
    End Function
    ''' <summary>
    ''' 主链路收到下级平台发来的关闭数据交换指令后，主链路停止数据交换任务，断开主链路的TCP连接
    ''' </summary>
    Public Sub Batch_Rec_Down_CloseLink_Inform(mc As MsgContentPlatform, mainITCP As TITCP, slaveITCP As TITCP)
        ' Closes the main link first and then the slave link, whatever the reason byte says. If
        ' closing the main link throws, the slave link stays open and only the error is logged.
        Try
            Dim closeReason As EnumGBUpPlatformCloseLinkeInfom
            closeReason = mc.Msgbody(0)
            My.Application.Log.WriteEntry(System.Enum.GetName(GetType(EnumGBUpPlatformCloseLinkeInfom), closeReason), TraceEventType.Information)
            '主链路停止数据交换任务
            '断开主链路的TCP连接
            mainITCP.Close()
            slaveITCP.Close()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_Down_CloseLink_Inform")
        End Try
    End Sub
    ''' <summary>
    ''' 从链路向对方主链路发起注销动作，并断开与主链路的TCP连接
    ''' </summary>
    Public Sub Batch_Rec_Up_Disconnect_Rsp(mc As MsgContentPlatform, itcp As TITCP, listener As TITCP)
        ' Closes the given connection and then the listener without reading the response body; a
        ' failure on the first close leaves the listener open.
        Try
            itcp.Close()
            listener.Close()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_Up_Disconnect_Rsp")
        End Try
    End Sub
    ''' <summary>
    ''' 主链路接收链路连接应答，根据应答结果建立或断开主链路
    ''' </summary>
    ''' <param name="verifyCode">应答中包含的verify code</param>
    Public Function Batch_Rec_UP_CONNECT_RSP(mc As MsgContentPlatform, ByRef verifyCode As UInt32) As EnumGBUpPlatformLinkConnectStatus
        ' Byte 0 is the link result and bytes 1 to 4 are the verify code. The code is written to
        ' the ByRef argument even when the result reports a failure. The handler passes
        ' _upPlatFormLinkVerifyCode here, so this is where that field is refreshed.
        Try
            Dim linkConnectResult As EnumGBUpPlatformLinkConnectStatus
            linkConnectResult = mc.Msgbody(0)
            verifyCode = ModulePacket.GetDWordFromByte(mc.Msgbody, 1)
            Return linkConnectResult
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_UP_CONNECT_RSP")
        End Try
    End Function
    ''' <summary>
    ''' 从链路收到下级平台总共收到车辆定位信息数量消息
    ''' </summary>
    Public Function Batch_Slave_Rec_Down_Total_Recv_Back_Msg(mc As MsgContentPlatform) As String
        ' The body is 4 + 8 + 8 bytes: a count, then start and end times, each read as a 64-bit
        ' number and converted by ModulePacket.GetDateFromUtc. The formatted summary is logged and
        ' also returned, and the handler logs it a second time. A failure returns an empty string.
        Try
            Dim recTotalVehicleGnssNum As UInt32
            Dim startTime As DateTime
            Dim endTime As DateTime
            Dim telDatetime As Long
            Dim strmsg As String
            Dim index As Integer
            index = 0
            '		    4	无符号整数
            recTotalVehicleGnssNum = ModulePacket.GetDWordFromByte(mc.Msgbody, index)
            index += 4
            '		    8	整数
            telDatetime = ModulePacket.GetLongFromByte(mc.Msgbody, index)
            startTime = ModulePacket.GetDateFromUtc(telDatetime)
            index += 8
            '		    8	整数
            telDatetime = ModulePacket.GetLongFromByte(mc.Msgbody, index)
            endTime = ModulePacket.GetDateFromUtc(telDatetime)
            ' The placeholders are reordered so the sentence reads start, end, then count, while
            ' the arguments stay in body order.
            strmsg = String.Format("从{1}到{2}共收到车辆定位信息{0}条", recTotalVehicleGnssNum, startTime, endTime)
            My.Application.Log.WriteEntry(strmsg)
            Return strmsg
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Total_Recv_Back_Msg")
        End Try
        ' Reached only when parsing threw, because the success path has already returned.
        Return String.Empty
    End Function
#End Region
#Region "UP_EXG_MSG/DOWN_EXG_MSG系列函数-车辆定位信息交换"
    ''' <summary>
    ''' Wraps a vehicle location sub-message in the 28-byte vehicle header: a 21-byte plate, a
    ''' 1-byte color, a 2-byte sub-type and a 4-byte sub-body length, followed by the sub-body.
    ''' Example: a 36-byte live position gives a 64-byte UP_EXG_MSG body. The warn, control and base
    ''' wrappers below repeat this layout.
    ''' </summary>
    Private Sub Batch_Send_Up_EXG_Msg(vno As String, vehicle_color As EnumCarColor, subDataType As GBUpPlatformSubDataType, subDataBody() As Byte, itcp As TITCP)
        Try
            Dim b() As Byte
            ReDim b(28 + subDataBody.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            itembytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            b(index) = vehicle_color
            index += 1
            itembytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            ' The length written is the sub-body's byte count, so the receiver can find where the
            ' sub-body ends without relying on the outer frame length.
            itembytes = ModulePacket.ConvertInt32ToArray(subDataBody.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            itembytes = subDataBody
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_EXG_MSG, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_EXG_Msg")
        End Try
    End Sub
    ''' <summary>
    ''' 向下级平台发送车辆信息注册消息
    ''' </summary>
    Public Sub Batch_Send_Up_Exg_Msg_Register(vno As String, carColor As EnumCarColor, itcp As TITCP, platFormID As String, producerID As String,
                                              terminalModel As String, terminalid As String, simCard As String, pcode As String)
        Try
            Dim subDataBody() As Byte
            ' 11 + 11 + 20 + 7 + 12 = 61 bytes. The field offsets stay aligned only if each
            ' conversion returns exactly its field width.
            ReDim subDataBody(11 + 11 + 20 + 7 + 12 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    11	字符串
            itembytes = ModulePacket.ConvertStringToArray(pcode + platFormID, 11)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    11	字符串
            itembytes = ModulePacket.ConvertStringToArray(pcode + producerID, 11)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    20	    字符串	
            itembytes = ModulePacket.ConvertStringToArray(terminalModel, 20)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            7	    字符串	应为十进制或者大写十六进制，
            itembytes = ModulePacket.ConvertStringToArray(terminalid, 7)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            12	    字符串	
            itembytes = ModulePacket.ConvertStringToArrayPrefix(simCard, 12)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_REGISTER, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Exg_Msg_Register")
        End Try
    End Sub
    ''' <summary>
    ''' The GNSS record's own ToBytes output forms the whole sub-body, so a single live position
    ''' carries no count byte.
    ''' </summary>
    Public Sub Batch_Send_up_exg_msg_real_location(vno As String, carColor As EnumCarColor, itcp As TITCP, gnssData As ClassGBPlatformGNSSData)
        Try
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_REAL_LOCATION, gnssData.ToBytes, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_up_exg_msg_real_location")
        End Try
    End Sub
    ''' <summary>
    ''' 上传车辆定位信息交换消息
    ''' </summary>
    Public Sub Batch_Send_up_exg_msg_history_location(vno As String, carColor As EnumCarColor, itcp As TITCP, gnssDataList As List(Of ClassGBPlatformGNSSData))
        Try
            Dim subDataBody() As Byte
            ' One count byte plus 36 bytes per record; the size assumes every ToBytes call returns
            ' 36 bytes. Example: 3 records give 1 + 108 = 109 bytes.
            ReDim subDataBody(1 + gnssDataList.Count * 36 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    1	无符号整数	交换的车辆定位信息数目
            subDataBody(index) = CByte(gnssDataList.Count)
            index += 1
            For Each myGnssData As ClassGBPlatformGNSSData In gnssDataList
                '车辆定位信息	        36	数据体	参见定位信息表表 5
                itembytes = myGnssData.ToBytes
                Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
                index += itembytes.Length
            Next
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_HISTORY_LOCATION, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_up_exg_msg_history_location")
        End Try
    End Sub
    ''' <summary>
    ''' 启动车辆定位信息交换应答
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_RETURN_STARTUP_ACK(vno As String, carColor As EnumCarColor, itcp As TITCP)
        ' Acknowledges a start request with an empty sub-body. The packet handler calls this on
        ' the receiving connection before it raises RecDOWN_EXG_MSG_RETURN_STARTUP.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 - 1)
            Array.Resize(subDataBody, 0) '无包体
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_RETURN_STARTUP_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_RETURN_STARTUP_ACK")
        End Try
    End Sub

    ''' <summary>
    ''' Empty-body acknowledgement of an end request. The packet handler sends it on the receiving
    ''' connection before raising RecDOWN_EXG_MSG_RETURN_END.
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_RETURN_End_ACK(vno As String, carColor As EnumCarColor, itcp As TITCP)
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 - 1)
            Array.Resize(subDataBody, 0) '无包体
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_RETURN_END_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_RETURN_End_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' 申请交换指定车辆定位消息
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_APPLY_FOR_MONITOR_STARTUP(vno As String, carColor As EnumCarColor, itcp As TITCP, startTime As DateTime, endTime As DateTime)
        ' The sub-body is 16 bytes: the start time, then the end time, each turned into a 64-bit
        ' millisecond count by ModulePacket.ConvertDateToUtc and written by ConvertLongToArray.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(8 + 8 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    8	整数	UTC 时间格式，指北京时间 1970 年 1 月 1 日 0时 0 分 0 秒起的毫秒
            itembytes = ModulePacket.ConvertLongToArray(ModulePacket.ConvertDateToUtc(startTime))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    8	整数	UTC 时间格式，指北京时间 1970 年 1 月 1 日 0时 0 分 0 秒起的毫秒
            itembytes = ModulePacket.ConvertLongToArray(ModulePacket.ConvertDateToUtc(endTime))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_APPLY_FOR_MONITOR_STARTUP, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_APPLY_FOR_MONITOR_STARTUP")
        End Try
    End Sub
    ''' <summary>
    ''' Cancels a monitor request with an empty sub-body. The peer's answer arrives as
    ''' DOWN_EXG_MSG_APPLY_FOR_MONITOR_END_ACK and is raised as an event.
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_APPLY_FOR_MONITOR_END(vno As String, carColor As EnumCarColor, itcp As TITCP)
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 - 1)
            Array.Resize(subDataBody, 0) '无包体
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_APPLY_FOR_MONITOR_END, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_APPLY_FOR_MONITOR_END")
        End Try
    End Sub
    ''' <summary>
    ''' 从链路上传申请历史定位数据消息
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_APPLY_HisGnssdata_Req(vno As String, carColor As EnumCarColor, itcp As TITCP, startTime As DateTime, endTime As DateTime)
        ' Same 16-byte start and end layout as the monitor start request, sent under the
        ' history-data request sub-type. The answer arrives as DOWN_EXG_MSG_APPLY_HISGNSSDATA_ACK.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(8 + 8 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    8	整数	UTC 时间格式,北京时间 1970 年 1 月 1 日 0 时 0 分 0 秒起的毫秒
            itembytes = ModulePacket.ConvertLongToArray(ModulePacket.ConvertDateToUtc(startTime))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    8	整数	UTC 时间格式,北京时间 1970 年 1 月 1 日 0 时 0 分 0 秒起的毫秒
            itembytes = ModulePacket.ConvertLongToArray(ModulePacket.ConvertDateToUtc(endTime))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_APPLY_HISGNSSDATA_REQ, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_APPLY_HisGnssdata_Req")
        End Try
    End Sub
    ''' <summary>
    ''' 上报驾驶员身份信息请求应答
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_REPORT_DRIVER_INFO_ACK(vno As String, carColor As EnumCarColor, itcp As TITCP, driverName As String, driverid As String, licence As String, orgName As String)
        ' Fixed 276-byte sub-body (16 + 20 + 40 + 200) holding name, id, licence and organization
        ' in that order. The packet handler uses this to answer DOWN_EXG_MSG_REPORT_DRIVER_INFO.
        ' It passes the vehicle owner as name and id and empty strings for licence and
        ' organization.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(16 + 20 + 40 + 200 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    16	字符串	
            itembytes = ModulePacket.ConvertStringToArray(driverName, 16)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    20	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(driverid, 20)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    40	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(licence, 40)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    200	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(orgName, 200)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_REPORT_DRIVER_INFO_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_REPORT_DRIVER_INFO_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' 上报驾驶员身份信息
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_REPORT_DRIVER_INFO(vno As String, carColor As EnumCarColor, itcp As TITCP, driverName As String, driverid As String, licence As String, orgName As String)
        ' Same 276-byte layout and field order as the ACK variant; only the sub-type differs.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(16 + 20 + 40 + 200 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		    16	字符串	
            itembytes = ModulePacket.ConvertStringToArray(driverName, 16)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    20	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(driverid, 20)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    40	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(licence, 40)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		    200	字符串	为空时，则不上传该部分内容
            itembytes = ModulePacket.ConvertStringToArray(orgName, 200)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_REPORT_DRIVER_INFO, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_REPORT_DRIVER_INFO")
        End Try
    End Sub
    ''' <summary>
    ''' 上报车辆电子运单应答
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL_ACK(vno As String, carColor As EnumCarColor, itcp As TITCP, ewayBill As String)
        ' Variable sub-body: a 4-byte byte count, then the encoded text. An empty string gives a
        ' 4-byte body holding zero, which is what the packet handler sends in answer to
        ' DOWN_EXG_MSG_TAKE_EWAYBILL.
        Try
            Dim ewayBillBytes() As Byte = ModulePacket.ConvertStringToArray(ewayBill)
            Dim subDataBody() As Byte
            ReDim subDataBody(4 + ewayBillBytes.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		长度	            4	无符号整数	不大于 200000 字节
            itembytes = ModulePacket.ConvertInt32ToArray(ewayBillBytes.Length)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		内容	            长度	数据流	各企业自行定义，一般为 JSON 或 XML 数据格式
            itembytes = ewayBillBytes
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_TAKE_EWAYBILL_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' 请求车辆电子运单
    ''' </summary>
    Public Sub Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL(vno As String, carColor As EnumCarColor, itcp As TITCP, ewayBill As String)
        ' Same length-prefixed layout as the ACK variant. The length counts encoded bytes, not
        ' characters, so multi-byte text counts each of its bytes.
        Try
            Dim itembytes() As Byte
            itembytes = ModulePacket.ConvertStringToArray(ewayBill)
            Dim subDataBody() As Byte
            ReDim subDataBody(4 + itembytes.Length - 1)
            Dim index As Integer = 0
            '		长度	            4	无符号整数	不大于 200000 字节
            Dim itembytes1() As Byte
            itembytes1 = ModulePacket.ConvertInt32ToArray(itembytes.Length)
            Array.Copy(itembytes1, 0, subDataBody, index, itembytes1.Length)
            index += itembytes1.Length
            '		内容	            长度	数据流	各企业自行定义，一般为 JSON 或 XML 数据格式
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes1.Length
            Batch_Send_Up_EXG_Msg(vno, carColor, GBUpPlatformSubDataType.UP_EXG_MSG_TAKE_EWAYBILL, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL")
        End Try
    End Sub

    ''' <summary>
    ''' 从链路收到上级平台发来的实时交换车辆定位信息时，对指令进行解析并进行响应处理。
    ''' </summary>
    Public Function Batch_Slave_Rec_Down_EXG_Msg_Car_Location(msgData As Byte()) As ClassGBPlatformGNSSData
        ' A failed parse returns Nothing, and so does an exception from FromBytes, so callers must
        ' check for Nothing before using the result.
        Dim gnss As New ClassGBPlatformGNSSData
        Try
            If gnss.FromBytes(msgData, 0) Then
                Return gnss
            Else
                Return Nothing
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_EXG_Msg_Car_Location")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 从链路收到上级平台发来的补发交换车辆定位信息时，对指令进行解析并进行响应处理。
    ''' </summary>
    Public Function Batch_Slave_Rec_Down_EXG_Msg_History_ArcossArea(msgData As Byte()) As List(Of ClassGBPlatformGNSSData)
        ' Skips the leading count byte and walks the rest of the data in 36-byte steps, keeping
        ' each record that parses. Example: a 73-byte body gives records at offsets 1 and 37. A
        ' trailing piece shorter than 36 bytes makes Array.Copy throw; that is logged and the
        ' records gathered so far are still returned.
        Dim r As New List(Of ClassGBPlatformGNSSData)
        Try
            Dim index As Integer = 0

            '	交换的车辆定位信息数目	数目 不大于1000	1	无符号整数	交换的车辆定位信息数目

            index += 1
            '	车辆定位信息	数据体	不定	车辆定位信息表
            Do While index < msgData.Length
                Dim gnss As New ClassGBPlatformGNSSData

                Dim subMsgData(0 To 36 - 1) As Byte
                Array.Copy(msgData, index, subMsgData, 0, subMsgData.Length)
                ' A record that fails to parse is dropped, but the walk still moves 36 bytes on,
                ' so later records stay aligned.
                Dim pass As Boolean = gnss.FromBytes(subMsgData, 0)
                If pass Then
                    r.Add(gnss)
                End If
                index += subMsgData.Length
            Loop
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_EXG_Msg_History_ArcossArea")
        End Try
        Return r
    End Function
#End Region '#Region "UP_EXG_MSG/DOWN_EXG_MSG系列函数-车辆定位信息交换"
#Region "UP_PLATFORM_MSG/DOWN_PLATFORM_MSG-平台间信息交互"
    ''' <summary>
    ''' Platform-level sub-messages carry no vehicle fields, so the header is only 6 bytes: a 2-byte
    ''' sub-type and a 4-byte length, then the sub-body.
    ''' </summary>
    Private Sub Batch_Send_Up_PlatForm_Msg(subDataType As GBUpPlatformSubDataType, subDataBody() As Byte, itcp As TITCP)
        Try
            Dim b() As Byte
            ReDim b(6 + subDataBody.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            itembytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            itembytes = ModulePacket.ConvertInt32ToArray(subDataBody.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            itembytes = subDataBody
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_PLATFORM_MSG, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_PlatForm_Msg")
        End Try
    End Sub
    ''' <summary>
    ''' The sub-body is 1 + 12 + 4 + 4 bytes for object type, object id, info id and content length,
    ''' followed by the content. Example: 10 content bytes give a 31-byte sub-body and a 37-byte
    ''' platform message.
    ''' </summary>
    Public Sub Batch_Send_Up_PlatForm_Msg_Post_Query_Ack(itcp As TITCP, infoID As UInt32, infoContent As String, objectType As EnumGBUpPlatFormMsgPostQueryACKObjectType, objectID As String)
        Try
            Dim infoContentBytes() As Byte
            infoContentBytes = ModulePacket.ConvertStringToArray(infoContent)
            Dim b() As Byte
            ReDim b(1 + 12 + 4 + 4 + infoContentBytes.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            b(index) = objectType
            index += 1
            Select Case objectType
                Case EnumGBUpPlatFormMsgPostQueryACKObjectType.下级平台所属所有业户
                    '对象ID为0代表下级平台所属所有下级平台和业户
                    objectID = 0
            End Select
            '		            12	字符串	对象ID，当对象类型为下级平台时，ObjectID 为下级平台编号，前6为HN为地方行政区，编号统一经过 GB/T 2260–2007 标准。后 6 位规则同国家平台。
            itembytes = ModulePacket.ConvertStringToArray(objectID, 12)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	信息标识，与动态信息列表中信息标识一致
            itembytes = ModulePacket.ConvertInt32ToArray(infoID)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	指信息内容长度，不大于 2048
            itembytes = ModulePacket.ConvertInt32ToArray(infoContentBytes.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            长度	字符串	信息内容长度
            itembytes = infoContentBytes
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            ' The finished sub-body goes through the 6-byte platform wrapper, so the frame carries
            ' its length twice: once for the content and once for the whole sub-body.
            Batch_Send_Up_PlatForm_Msg(GBUpPlatformSubDataType.UP_PLATFORM_MSG_POST_QUERY_ACK, b, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_PlatForm_Msg_Post_Query_Ack")
        End Try
    End Sub
    ''' <summary>
    ''' Four-byte sub-body echoing the info id. The packet handler sends it on the main link after
    ''' raising RecDOWN_PLATFORM_MSG_INFO_REQ.
    ''' </summary>
    Public Sub Batch_Send_Up_PlatForm_Msg_Info_Ack(itcp As TITCP, infoID As UInt32)
        Try
            Dim b() As Byte
            ReDim b(4 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		            4	无符号整数	信息标识，与动态信息列表中信息标识一致
            itembytes = ModulePacket.ConvertInt32ToArray(infoID)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            Batch_Send_Up_PlatForm_Msg(GBUpPlatformSubDataType.UP_PLATFORM_MSG_INFO_ACK, b, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_PlatForm_Msg_Info_Ack")
        End Try
    End Sub
#End Region '#Region "UP_PLATFORM_MSG/DOWN_PLATFORM_MSG-平台间信息交互"
#Region "UP_WARN_MSG/DOWN_WARN_MSG-车辆报警信息交互"
    ''' <summary>
    ''' Builds and sends an UP_WARN_MSG frame with the same 28-byte vehicle header as
    ''' Batch_Send_Up_EXG_Msg. Every warn reply sender below routes through it with its own
    ''' sub-type.
    ''' </summary>
    Public Sub Batch_Rec_Up_Warn_Msg(vno As String, carColor As EnumCarColor, subDataType As GBUpPlatformSubDataType, subDATA() As Byte, itcp As TITCP)
        Try
            Dim b() As Byte
            ReDim b(28 + subDATA.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		            21	字符串	车牌号按照文件附录 A.3 编码つ规，车辆未上牌时，上传 车辆唯一编号（区分同色车牌）
            itembytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            1	无符号整数	车牌颜色 车牌按照 JT/T415-2006 中 5.4.12 的规定;未上牌车辆，应填入 9
            b(index) = carColor
            index += 1
            '		            2	无符号整数	业务数据类型
            itembytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	业务数据长度，不大于 200000 字节
            itembytes = ModulePacket.ConvertInt32ToArray(subDATA.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            业务数据长度	字符串	业务数据
            itembytes = subDATA
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_WARN_MSG, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Rec_Up_Warn_Msg")
        End Try
    End Sub
    ''' <summary>
    ''' Five bytes: the 4-byte supervision id from the request, then a 1-byte result.
    ''' </summary>
    Public Sub Batch_Send_Up_Warn_Msg_Urge_Todo_ACK(vno As String, carColor As EnumCarColor, itcp As TITCP, alertID As UInt32, result As EnumGBUpPlatformWarnMsgUrgeTodoAckResult)
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(5 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		            4	无符号整数	督办唯一标识号，由上级平台生成，上下级唯一标识一个督办信息
            itembytes = ModulePacket.ConvertInt32ToArray(alertID)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            1	无符号整数	督办结果：0x00：处理完成；0x01：不作为；0x02：虚假处理；0xFF：其他
            subDataBody(index) = result
            Batch_Rec_Up_Warn_Msg(vno, carColor, GBUpPlatformSubDataType.UP_WARN_MSG_URGE_TODO_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Warn_Msg_Urge_Todo_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' The sub-body is 19 fixed bytes plus the encoded message: source 1, type 2, time 8, warn id 4
    ''' and length 4. Example: a 30-byte message gives 49 bytes, and 77 once the warn header is
    ''' added.
    ''' </summary>
    Public Sub Batch_Send_Up_Warn_Msg_ADPT_INFO(vno As String, carColor As EnumCarColor, itcp As TITCP, alertMsg As String, ws As EnumGBUpPlatformWarnMsgADPTInfoWarnSrc, warnType As EnumGBAlarm, warnTime As DateTime, warnID As UInt32)
        Try
            Dim warnMsgData() As Byte
            warnMsgData = ModulePacket.ConvertStringToArray(alertMsg)
            Dim subDataBody() As Byte
            ReDim subDataBody(1 + 2 + 8 + 4 + 4 + warnMsgData.Length - 1)
            Dim index As Integer = 0
            '		            1	无符号整数	信息来源：0x01：车载终端；0x02：终端厂商平台；0x03：企业平台
            subDataBody(index) = ws
            index += 1
            Dim itembytes As Byte()
            '		            2	无符号整数	报警类型，参见7.2.15
            itembytes = ModulePacket.ConvertShortToArray(CInt(warnType))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            8	整数	报警时间，UTC时间格式,指北京时间 1970 年 1 月 1 种 0 时 0 分 0 秒起的毫秒
            itembytes = ModulePacket.ConvertLongToArray(ModulePacket.ConvertDateToUtc(warnTime))
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	报警ID，同一车辆的唯一标识码，报警解除之前不会重复
            itembytes = ModulePacket.ConvertInt32ToArray(warnID)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	后续字节数，可以是 0，不能大于200000，制定平台互联协议的编号
            itembytes = ModulePacket.ConvertInt32ToArray(warnMsgData.Length)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            长度	变长	报警附加内容，数据格式由制定平台互联协议的编号厂家自行协商确定，如链接到指定的url
            itembytes = warnMsgData
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            Batch_Rec_Up_Warn_Msg(vno, carColor, GBUpPlatformSubDataType.UP_WARN_MSG_ADPT_INFO, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Warn_Msg_ADPT_INFO")
        End Try
    End Sub
    Public Sub Batch_Send_Up_Warn_Msg_ADPT_Todo_INFO(vno As String, carColor As EnumCarColor, itcp As TITCP, warnID As UInt32, result As EnumGBUpPlatformWarnMsgUrgeTodoAckResult)
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(5 - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		            4	无符号整数	报警ID，同一车辆的唯一标识码，报警解除之前不会重复
            itembytes = ModulePacket.ConvertInt32ToArray(warnID)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            1	无符号整数	处理结果：0x00：处理完成；0x01：不作为；0x02：虚假处理；0xFF：其他
            subDataBody(index) = result
            Batch_Rec_Up_Warn_Msg(vno, carColor, GBUpPlatformSubDataType.UP_WARN_MSG_ADPT_TODO_INFO, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Warn_Msg_ADPT_Todo_INFO")
        End Try
    End Sub
#End Region '#Region "UP_WARN_MSG/DOWN_WARN_MSG-车辆报警信息交互"
#Region "UP_CTRL_MSG/DOWN_CTRL_MSG-车辆监管"
    ''' <summary>
    ''' Control replies use the same 28-byte vehicle header as the exchange wrapper and are framed
    ''' as UP_CTRL_MSG.
    ''' </summary>
    Public Sub Batch_Send_Up_Ctrl_Msg(vno As String, carColor As EnumCarColor, subDataType As GBUpPlatformSubDataType, subDATA() As Byte, itcp As TITCP)
        Try
            Dim b() As Byte
            ReDim b(28 + subDATA.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '	            21	字符串	车牌号按照文件附录 A.3 编码，车辆未上牌时，上传 车辆唯一编号（区分同色车牌）
            itembytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            1	无符号整数	车牌颜色 车牌按照 JT/T415-2006 中 5.4.12 的规定;未上牌车辆，应填入 9
            b(index) = carColor
            index += 1
            '		            2	无符号整数	业务数据类型
            itembytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            4	无符号整数	业务数据长度，不大于 200000 字节
            itembytes = ModulePacket.ConvertInt32ToArray(subDATA.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		            业务数据长度	字符串	业务数据
            itembytes = subDATA
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_CTRL_MSG, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg")
        End Try
    End Sub
    ''' <summary>
    ''' 上报车辆实时定位信息
    ''' </summary>
    Public Sub Batch_Send_Up_Ctrl_Msg_Monitor_Vehicle_ACK(vno As String, carColor As EnumCarColor, result As EnumGBPlatformUpCtrlMsgMonitorVehicleACK, itcp As TITCP)
        ' A one-byte sub-body holding the result, so the whole control message is 29 bytes.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 - 1)
            Dim index As Integer = 0
            subDataBody(index) = result
            Batch_Send_Up_Ctrl_Msg(vno, carColor, GBUpPlatformSubDataType.UP_CTRL_MSG_MONITOR_VEHICLE_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg_Monitor_Vehicle_ACK")
        End Try
    End Sub

    ''' <summary>
    ''' 上传车辆拍照应答
    ''' </summary>
    ''' <param name="result">上传车辆拍照应答时，接收对方消息的处理结果</param>
    ''' <param name="gnssData">发送照片时的定位信息</param>
    ''' <param name="LensID">摄像头ID（指“视频表3中”的“A7  摄像头ID”）</param>
    ''' <param name="resolution">摄像头ID对应设备的分辨率</param>
    ''' <param name="photoType">照片格式</param>
    ''' <param name="photos">照片及alen标识的图片数据</param>
    Public Sub Batch_Send_Up_Ctrl_Msg_Take_Photo_ACK(vno As String, carColor As EnumCarColor, result As EnumGBUpPlatformPhotoRspFlag, gnssData() As Byte, LensID As Byte, resolution As EnumResolution, photoType As EnumGBMultiMediaFormatCode, photos() As Byte, itcp As TITCP)
        ' The size is 44 fixed bytes (1 + 36 + 1 + 4 + 1 + 1) plus the photo. The order is result,
        ' position, lens id, photo length, resolution, format, then photo data, so the length
        ' field comes before the two format bytes. The size assumes a 36-byte gnssData; any other
        ' length shifts the later fields, and a longer one makes the final copy overrun.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 + 36 + 1 + 4 + 1 + 1 + photos.Length - 1)
            Dim index As Integer = 0
            subDataBody(index) = result
            index += 1
            Array.Copy(gnssData, 0, subDataBody, index, gnssData.Length)
            index += gnssData.Length
            subDataBody(index) = LensID
            index += 1
            Dim itembytes() As Byte
            itembytes = ModulePacket.ConvertInt32ToArray(photos.Length)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            subDataBody(index) = resolution
            index += 1
            subDataBody(index) = photoType
            index += 1
            Array.Copy(photos, 0, subDataBody, index, photos.Length)
            Batch_Send_Up_Ctrl_Msg(vno, carColor, GBUpPlatformSubDataType.UP_CTRL_MSG_TAKE_PHOTO_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg_Take_Photo_ACK")
        End Try
    End Sub

    ''' <summary>
    ''' 上传下发车辆服务应答
    ''' </summary>
    Public Sub Batch_Send_Up_Ctrl_Msg_Text_Info_ACK(vno As String, carColor As EnumCarColor, result As EnumGBUPPlatformCtrlMsgTextInfoACK, msgID As UInt32, itcp As TITCP)
        ' Five bytes: the 4-byte message id taken from the request, then the 1-byte result.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(4 + 1 - 1)
            Dim index As Integer = 0
            '		            4	无符号整数	下发车辆应答时 评论 ID
            Dim itembytes As Byte()
            itembytes = ModulePacket.ConvertInt32ToArray(msgID)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            1	无符号整数	下发车辆应答时 答复内容 0x01：关闭语音提示 0x02：打开语音提示 0x03：关闭数据上报 0x04：打开数据上报 0x05：点名
            subDataBody(index) = result
            Batch_Send_Up_Ctrl_Msg(vno, carColor, GBUpPlatformSubDataType.UP_CTRL_MSG_TEXT_INFO_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg_Text_Info_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' 上传提取存储行驶记录回复信息
    ''' </summary>
    Public Sub Batch_Send_Up_Ctrl_Msg_TAKE_TRAVEL_ACK(vno As String, carColor As EnumCarColor, cmdType As EnumGBTrackRecordControlCmd, travelData As String, itcp As TITCP)
        ' One command byte, a 4-byte length and the encoded travel data. Example: 100 data bytes
        ' give a 105-byte sub-body.
        Try
            Dim travelDataBytes() As Byte
            travelDataBytes = ModulePacket.ConvertStringToArray(travelData)
            Dim subDataBody() As Byte
            '		            1	无符号整数	完成下载对应的命令类型 
            '0x70、0x71、0x72、0x73、0x74、0x75、0x82、0x83、0xC2、0xC3、0xCD
            ReDim subDataBody(1 + 4 + travelDataBytes.Length - 1)
            Dim index As Integer = 0
            subDataBody(index) = cmdType
            index += 1
            Dim itembytes() As Byte
            '		            4	无符号整数	行驶记录数据的长度
            itembytes = ModulePacket.ConvertInt32ToArray(travelDataBytes.Length)
            Array.Copy(itembytes, 0, subDataBody, index, itembytes.Length)
            index += itembytes.Length
            '		            根据行驶记录数据长度确定	字符串	行驶记录数据
            Array.Copy(travelDataBytes, 0, subDataBody, index, travelDataBytes.Length)
            Batch_Send_Up_Ctrl_Msg(vno, carColor, GBUpPlatformSubDataType.UP_CTRL_MSG_TAKE_TRAVEL_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg_TAKE_TRAVEL_ACK")
        End Try
    End Sub
    ''' <summary>
    ''' 上传
    ''' </summary>
    Public Sub Batch_Send_Up_Ctrl_Msg__EMERGENCY_MONITORING_ACK(vno As String, carColor As EnumCarColor, result As EnumGBUpPlatformCtrlMsgEmergencyMonitoringACK, itcp As TITCP)
        ' A one-byte result only, wrapped like the other control replies.
        Try
            Dim subDataBody() As Byte
            ReDim subDataBody(1 - 1)
            Dim index As Integer = 0
            subDataBody(index) = result
            Batch_Send_Up_Ctrl_Msg(vno, carColor, GBUpPlatformSubDataType.UP_CTRL_MSG_EMERGENCY_MONITORING_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Ctrl_Msg__EMERGENCY_MONITORING_ACK")
        End Try
    End Sub

    ''' <summary>
    ''' 从链路收到下级平台发来的车辆监控指令时，对指令进行解析并进行响应处理。
    ''' </summary>
    ''' <param name="data">原始数据</param>
    Public Function Batch_Slave_Rec_Down_Ctrl_Msg_Monitor_Vehicle_Req(data() As Byte, itcp As TITCP) As String
        ' The whole sub-body is decoded as one string and every hyphen is removed. If decoding
        ' throws, the string stays empty and that empty string is returned.
        Dim passwd As String = String.Empty
        Try
            '	            10	字符串	监控平台向车辆发送监控指令时需要接入监控时的密码；密码按照 JT/T 808 的规则进行设置。
            passwd = ModulePacket.GetStringFromByteArray(data)
            passwd = passwd.Replace("-", "")
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Ctrl_Msg_Monitor_Vehicle_Req")
        End Try
        Return passwd
    End Function

    ''' <summary>
    ''' 从链路收到下级平台发来的车辆拍照请求指令时，对指令进行解析并进行响应处理。
    ''' </summary>
    ''' <param name="data">原始数据</param>
    Public Sub Batch_Slave_Rec_Down_Ctrl_Msg_Take_Photo_Req(data() As Byte, itcp As TITCP, ByRef lensID As Byte, ByRef resolution As EnumResolution)
        ' Byte 0 is the lens id and byte 1 is the resolution, both returned ByRef. With a 1-byte
        ' body the lens id is set before the second read throws, so the caller sees a new lens id
        ' next to its previous resolution.
        Try
            Dim index As Integer = 0
            '	            1	无符号整数	摄像头ID（指“视频表3中”的“A7  摄像头ID”）
            lensID = data(index)
            index += 1
            '	            1	无符号整数	摄像头ID对应设备的分辨率
            resolution = data(index)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Ctrl_Msg_Take_Photo_Req")
        End Try
    End Sub
    ''' <summary>
    ''' 从链路收到下级平台发来的下发车辆服务指令时，对指令进行解析并进行响应处理。
    ''' </summary>
    ''' <param name="data">原始数据</param>
    Public Sub Batch_Slave_Rec_Down_Ctrl_Msg_Text_Info_Req(data() As Byte, itcp As TITCP, ByRef msgID As UInt32, ByRef msgPriority As EnumGBPlatformSuperVisionLevel, ByRef msgContent As String)
        ' Layout: a 4-byte id, a 1-byte priority, a 4-byte length, then that many content bytes. A
        ' length of zero gives an empty array and empty text. A length larger than what remains
        ' makes Array.Copy throw; that is logged, with the id and priority already set.
        Try
            Dim index As Integer = 0
            '	            4	无符号整数	下发车辆应答时 评论 ID
            msgID = ModulePacket.GetDWordFromByte(data, index)
            index += 4
            '	            1	无符号整数	下发车辆应答时 服务优先级 1-关闭数据上传 2-打开数据上传 3-关闭语音提示 4-打开语音提示 5-点名 6-紧急调度 7-应急疏散 8-抢险救援
            msgPriority = data(index)
            index += 1
            ' 	            4	无符号整数	信息内容长度，不大于 1024
            Dim infoLen As Integer = ModulePacket.GetInt32FromByteArray(data, index)
            index += 4
            ' 	            长度	文本		信息内容
            Dim msgBytes(0 To infoLen - 1) As Byte
            Array.Copy(data, index, msgBytes, 0, msgBytes.Length)
            msgContent = ModulePacket.GetStringFromByteArray(msgBytes)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Ctrl_Msg_Text_Info_Req")
        End Try
    End Sub

    ''' <summary>
    ''' 从链路收到下级平台发来的提取存储行驶记录时，对指令进行解析并进行响应处理。
    ''' </summary>
    ''' <param name="data">原始数据</param>
    Public Sub Batch_Slave_Rec_Down_Ctrl_Msg_Take_Travel_Req(data() As Byte, itcp As TITCP, ByRef cmdType As EnumGBTrackRecordControlCmd)
        ' Only byte 0 is read, as the command type, and the rest of the body is ignored.
        Try
            Dim index As Integer = 0
            '	            1	无符号整数	完成下载对应的命令类型 
            '0x70、0x71、0x72、0x73、0x74、0x75、0x82、0x83、0xC2、0xC3、0xCD
            cmdType = data(index)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Ctrl_Msg_Take_Travel_Req")
        End Try

    End Sub
    ''' <summary>
    ''' Reads fixed-width fields in order: strings of 10, 20, 49, 22 and 32 bytes, two 2-byte ports
    ''' and an 8-byte end time, 145 bytes in all. The end time is stored as the raw 64-bit number,
    ''' not converted to a date. On failure the partly filled object is still returned.
    ''' </summary>
    Public Function Batch_Slave_Rec_Down_Ctrl_Msg_Emergency_Monitoring_Req(data() As Byte, itcp As TITCP) As ClassGBTerminalControl
        Dim r As New ClassGBTerminalControl
        Try
            Dim index As Integer = 0
            With r
                '		            10	字符串	接入监控时，监控平台分配的鉴权码，各车载终端根据接入的平台的鉴权码确认平台的合法性。
                .监控平台鉴权码 = ModulePacket.GetStringFromByteArray(data, 10, index)
                index += 10
                '		            20	字符串	终端拨入专用服务器的接入点名称。当名称为 CDMA 网络时则为PPP的连接用户名，密码 为“card”，动态分配私有地址。
                .拨号点名称 = ModulePacket.GetStringFromByteArray(data, 20, index)
                index += 20
                '		            49	字符串	终端拨入专用服务器时使用的拨号用户名。
                .拨号用户名 = ModulePacket.GetStringFromByteArray(data, 49, index)
                index += 49
                '		            22	字符串	终端拨入专用服务器时使用的拨号密码。
                .拨号密码 = ModulePacket.GetStringFromByteArray(data, 22, index)
                index += 22
                '		            32	字符串	域名或者IP地址，主链路进行数据交换时直接组播，采用Big- Endian 格式，当输入 IP 位数小于 32 时，其余补“0x00”
                .地址 = ModulePacket.GetStringFromByteArray(data, 32, index)
                index += 32
                '		            2	无符号短整数	TCP 端口，主链路进行数据交换时直接组播
                .TCP端口 = ModulePacket.GetShortFromByteArray(data, index)
                index += 2
                '		            2	无符号短整数	UDP 端口，主链路进行数据交换时直接组播
                .UDP端口 = ModulePacket.GetShortFromByteArray(data, index)
                index += 2
                '		            8	整数	UTC 时间格式，指北京时间 1970 年 1 月 1 日 0 时 0 分 0 秒起的毫秒
                .连接到指定服务器结束时间 = ModulePacket.GetLongFromByte(data, index)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Ctrl_Msg_Emergency_Monitoring_Req")
        End Try
        Return r
    End Function
#End Region '#Region "UP_CTRL_MSG/DOWN_CTRL_MSG-车辆监管"
#Region "UP_BASE_MSG/DOWN_BASE_MSG-车辆基本信息交互"
    ''' <summary>
    ''' Base-info replies reuse the 28-byte vehicle header and are framed as UP_BASE_MSG.
    ''' </summary>
    Public Sub Batch_Send_Up_Base_Msg(vno As String, carColor As EnumCarColor, subDataType As GBUpPlatformSubDataType, subDATA() As Byte, itcp As TITCP)
        Try
            Dim b() As Byte
            ReDim b(28 + subDATA.Length - 1)
            Dim index As Integer = 0
            Dim itembytes() As Byte
            '		        21	字符串	车牌号按照文件附录 A.3 编码，车辆未上牌时，上传 车辆唯一编号（区分同色车牌）
            itembytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		        1	无符号整数	车牌颜色 车牌按照 JT/T415-2006 中 5.4.12 的规定;未上牌车辆，应填入 9
            b(index) = carColor
            index += 1
            '		        2	无符号整数	业务数据类型
            itembytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		        4	无符号整数	业务数据长度，不大于 200000 字节
            itembytes = ModulePacket.ConvertInt32ToArray(subDATA.Length)
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            '		        业务数据长度	字符串	业务数据
            itembytes = subDATA
            Array.Copy(itembytes, 0, b, index, itembytes.Length)
            index += itembytes.Length
            BatchSendMsg(GBUpPlatFormDataType.UP_BASE_MSG, b, itcp, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Base_Msg")
        End Try
    End Sub
    ''' <summary>
    ''' 上传车辆车辆信息接入申请应答
    ''' </summary>
    ''' <param name="carInfo">车辆信息，字符串数组</param>
    Public Sub Batch_Send_Up_Base_Msg_Added_ACK(vno As String, carColor As EnumCarColor, carInfo As String, itcp As TITCP)
        ' The sub-body is just the encoded text. The packet handler builds that text with
        ' ModuleUpPlatform.ConvertVehicleStatusInfoToString.
        Try
            Dim subDataBody() As Byte
            subDataBody = ModulePacket.ConvertStringToArray(carInfo)
            Batch_Send_Up_Base_Msg(vno, carColor, GBUpPlatformSubDataType.UP_BASE_MSG_VEHICLE_ADDED_ACK, subDataBody, itcp)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Send_Up_Base_Msg_Added_ACK")
        End Try
    End Sub
#End Region '#Region "UP_BASE_MSG/DOWN_BASE_MSG-车辆基本信息交互"
    ''' <summary>
    ''' Raised with the result after the verify-code reply has been sent, whether the code matched
    ''' or not.
    ''' </summary>
    Public Event RecDOWN_CONNECT_REQ(sender As Object, mc As MsgContentPlatform, result As EnumGBDownPlatformConnectRsp)
    Public Event RecDOWN_PLATFORM_MSG_POST_QUERY_REQ(sender As Object, mc As MsgContentPlatform, sm As ClassSendMsg, pm As ClassGBPlatFormMsgBody)
    Public Event RecDOWN_PLATFORM_MSG_INFO_REQ(sender As Object, mc As MsgContentPlatform, sm As ClassSendMsg)
    Public Event RecDown_WARN_MSG_URGE_TODO_REQ(sender As Object, mc As MsgContentPlatform, sm As ClassSendMsg, camsgReq As ClassGBPlatformAlermMsgREQ)
    Public Event RecDown_WARN_MSG_INFORM_TIPS(sender As Object, mc As MsgContentPlatform, sm As ClassSendMsg)    '报警预警
    Public Event RecDown_WARN_MSG_EXG_INFORM(sender As Object, mc As MsgContentPlatform, sm As ClassSendMsg)    '交换报警信息
    Public Event RecDOWN_CTRL_MSG(sender As Object, mc As MsgContentPlatform, exm As ClassGBPlatformExgMsg)
    Public Event RecUP_DISCONNECT_RSP(sender As Object, mc As MsgContentPlatform)

    Public Event RecDown_RealVideo_Msg_StartUp(sender As Object, mc As MsgContentPlatform, vno As String, channelId As EnumGBAVLogicalChannelID, avTiemType As EnumGBVideoResourceType) '实时音视频传输请求  
    Public Event RecDown_RealVideo_Msg_End(sender As Object, mc As MsgContentPlatform, vno As String, channelId As EnumGBAVLogicalChannelID, avTiemType As EnumGBVideoResourceType)  '实时音视频传输结束
    Public Event RecDown_RealVideo_FileList_Req(sender As Object, mc As MsgContentPlatform, vno As String, req As ClassGBVideoResourcesListFormatReq) '请求音视频资源列表


    Public Event RecDown_Playback_Msg_Startup(sender As Object, mc As MsgContentPlatform, vno As String, req As ClassGBVideoResourcesListFormatReq) '实时音视频回放请求  
    Public Event RecDown_Playback_Msg_Control(sender As Object, mc As MsgContentPlatform, vno As String, controlType As EnumGBVideoPlayBackControl, playSpeed As EnumGBVideoPlaySpeed, playTime As DateTime)  '实时音视频回放控制


    Public Event RecDown_Download_Msg_Startup(sender As Object, mc As MsgContentPlatform, vno As String, req As ClassGBVideoResourcesListFormatReq) '文件下载请求
    Public Event RecUp_Download_Msg_End_Inform_Ack(sender As Object, mc As MsgContentPlatform, vno As String, result As EnumGBVideoRealVideoReqResult, sessionID As UInt16)
    Public Event RecDown_Download_Msg_Control(sender As Object, mc As MsgContentPlatform, vno As String, sessionID As UInt16, playMode As EnumGBVideoPlayMode)

    Public Event RecDOWN_EXG_MSG_CAR_LOCATION(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, gnss As ClassGBPlatformGNSSData)
    Public Event RecDOWN_EXG_MSG_HISTORY_ARCOSSAREA(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, gnssList As List(Of ClassGBPlatformGNSSData))
    Public Event RecDOWN_EXG_MSG_CAR_INFOBus(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, bufInfo As ClassGBPlatformBusVehicleInfo)
    Public Event RecDOWN_EXG_MSG_CAR_INFOTrack(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, trackInfo As ClassGBPlatformTrackVehicleInfo)
    Public Event RecDOWN_EXG_MSG_RETURN_STARTUP(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, r As EnumGBDownPlatformExgMsgReturnStartUPReason)
    Public Event RecDOWN_EXG_MSG_RETURN_END(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, r As EnumGBDownPlatformExgMsgReturnEndReason)
    Public Event RecDOWN_EXG_MSG_APPLY_FOR_MONITOR_STARTUP_ACK(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, r As EnumGBDownPlatformExgMsgApplyForMonitorStartUpACK)
    Public Event RecDOWN_EXG_MSG_APPLY_FOR_MONITOR_END_ACK(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, r As EnumGBDownPlatformExgMsgApplyForMonitorEndACK)
    Public Event RecDOWN_EXG_MSG_APPLY_HISGNSSDATA_ACK(sender As Object, mc As MsgContentPlatform, extMsg As ClassGBPlatformExgMsg, r As EnumGBDownPlatformExgMsgApplyHISGNSSDATAACK)
    ''' <summary>
    ''' Raised for message ids outside the main switch when the latest BatchRecMsg call enabled
    ''' transit; in that case no local video parsing happens.
    ''' </summary>
    Public Event RecDown_NeedSendToTransitServer(sender As Object, mc As MsgContentPlatform)
    ''' <summary>
    ''' Called by the parser for each whole packet. The sender argument is logged through
    ''' BitConverter.ToString, so it is the packet's raw bytes. Link-control messages are answered
    ''' here, and business messages are parsed into wrapper objects and passed on through the
    ''' events. Unlisted ids go to BatchOtherPlatformDataType or to the transit event.
    ''' </summary>
    Private Sub batchRecMsgUpPlatForm_RecEntirePacket(sender As Object, mc As MsgContentPlatform, dataRecSrc As String) Handles batchRecMsgUpPlatForm.RecEntirePacket
        Try
            If _writeLog Then
                My.Application.Log.WriteEntry(
          String.Format(
              "recdata {4} msgID:{0},msgName:{1},msgbody:{2},entireData:{3}", mc.MsgID, System.Enum.GetName(GetType(GBUpPlatFormDataType), mc.MsgID),
              BitConverter.ToString(mc.Msgbody), BitConverter.ToString(sender), dataRecSrc))
            End If

            With mc
                Select Case .MsgID
                    Case GBUpPlatFormDataType.DOWN_CONNECT_REQ
                        ' The code is checked against _upPlatFormLinkVerifyCode, which the latest
                        ' UP_CONNECT_RSP refreshed, and the reply goes out on the connection the
                        ' request arrived on.
                        Dim rsp As EnumGBDownPlatformConnectRsp = Batch_Slave_Rec_Down_Connect_Req(mc, Me._upPlatFormLinkVerifyCode, .TITCP)
                        Select Case rsp
                            Case EnumGBDownPlatformConnectRsp.成功
                                ' Only a successful login adopts the arriving connection as the
                                ' slave link, so later link-test and disconnect replies go there.
                                Me.slaveLinkTITCP = .TITCP
                        End Select
                        ' The enum is joined to the text as its number, not its name, unlike the
                        ' name lookups used in the other log lines.
                        My.Application.Log.WriteEntry("收到上级平台登陆本平台的消息 " & rsp)
                        RaiseEvent RecDOWN_CONNECT_REQ(sender, mc, rsp)
                    Case GBUpPlatFormDataType.DOWN_DISCONNECT_Req
                        ' The response is sent on the current slave link field, not on mc.TITCP.
                        ' After a match, the slave link is closed and the field falls back to the
                        ' main link object, so later slave-side sends travel over the main
                        ' connection.
                        Dim r As Boolean = Batch_Slave_Rec_Down_Disconnect_Req(mc, Me.slaveLinkTITCP, Me._upPlatFormLinkVerifyCode)
                        If r Then
                            Me.slaveLinkTITCP.Close()
                            Me.slaveLinkTITCP = Me.mainLinkTITCP
                        End If
                    Case GBUpPlatFormDataType.DOWN_LINKTEST_REQ
                        ' The reply goes to the stored slave link, which may differ from the
                        ' connection the request came in on.
                        Batch_Slave_Rec_Down_LinkTest_Req(mc, Me.slaveLinkTITCP)
                        My.Application.Log.WriteEntry("收到从链路连接保持请求")
                    Case GBUpPlatFormDataType.DOWN_TOTAL_RECV_BACK_MSG
                        Dim recvMsg As String = Batch_Slave_Rec_Down_Total_Recv_Back_Msg(mc)
                        My.Application.Log.WriteEntry(recvMsg)
                    Case GBUpPlatFormDataType.UP_CONNECT_RSP
                        ' Passing the field ByRef overwrites the stored verify code with the one
                        ' carried in this response.
                        Dim linkConnectResult As EnumGBUpPlatformLinkConnectStatus = Batch_Rec_UP_CONNECT_RSP(mc, _upPlatFormLinkVerifyCode)
                        My.Application.Log.WriteEntry("连接HN上级平台：" & System.Enum.GetName(GetType(EnumGBUpPlatformLinkConnectStatus), linkConnectResult))
                        ' Both outcomes are only logged above, and neither changes any state here.
                        Select Case linkConnectResult
                            Case EnumGBUpPlatformLinkConnectStatus.成功
                            Case EnumGBUpPlatformLinkConnectStatus.VERIFYCODE错
                        End Select
                    Case GBUpPlatFormDataType.UP_DISCONNECT_RSP
                        My.Application.Log.WriteEntry("收到上级平台断开确认，开始断开")
                        ' Closing the links is not done here; subscribers to this event decide
                        ' what to close.
                        RaiseEvent RecUP_DISCONNECT_RSP(sender, mc)
                    Case GBUpPlatFormDataType.UP_LINKTEST_RSP
                        Batch_Rec_Up_LinkTest_Rsp(mc)
                        My.Application.Log.WriteEntry("收到主链路连接保持应答hn" & Now.ToString)
                    Case GBUpPlatFormDataType.DOWN_DISCONNECT_INFORM
                        Dim dwnPFDisconnectInfo As EnumGBDownPlatformDisconnectInform = Batch_Rec_Down_Disconnect_Inform(mc)
                        ' Every reason is only logged, and no connection is closed in this branch.
                        Select Case dwnPFDisconnectInfo
                            Case EnumGBDownPlatformDisconnectInform.从链路断开后请主链路主动连接从链路
                            Case EnumGBDownPlatformDisconnectInform.报错断开从链路
                            Case EnumGBDownPlatformDisconnectInform.其他原因断开从链路
                        End Select
                        My.Application.Log.WriteEntry(System.Enum.GetName(GetType(EnumGBDownPlatformDisconnectInform), dwnPFDisconnectInfo))
                    Case GBUpPlatFormDataType.DOWN_CLOSELINK_INFORM
                        Batch_Rec_Down_CloseLink_Inform(mc, mainLinkTITCP, slaveLinkTITCP) '主链路收到下级平台发来的关闭数据交换指令后，主链路停止数据交换任务，断开主链路的TCP连接
                    Case GBUpPlatFormDataType.DOWN_EXG_MSG
                        Dim pfEXGMSG As New ClassGBPlatformExgMsg
                        ' A sub-message that fails to parse ends the handler with no log entry.
                        If pfEXGMSG.FromBytes(mc) = False Then
                            Exit Sub
                        End If
                        Dim logSb As New StringBuilder
                        Select Case pfEXGMSG.SubDataType
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_CAR_LOCATION
                                Dim gnss As New ClassGBPlatformGNSSData
                                ' The live position is parsed from offset 0 of the sub-data; a
                                ' failed parse raises no event and adds nothing to the log text.
                                If gnss.FromBytes(pfEXGMSG.SubData, 0) Then
                                    RaiseEvent RecDOWN_EXG_MSG_CAR_LOCATION(sender, mc, pfEXGMSG, gnss)
                                    logSb.AppendFormat("交换车辆定位信息" & gnss.ToString())
                                End If
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_HISTORY_ARCOSSAREA
                                Dim index As Integer = 0
                                ' The first sub-data byte is the record count, and records are
                                ' read at index + j × 36. Example: a count of 3 reads offsets 1,
                                ' 37 and 73. The event receives whatever parsed, while the log
                                ' reports the announced count, not the parsed number.
                                Dim totalNum As Integer = pfEXGMSG.SubData(index)
                                index += 1
                                Dim subDataList As New List(Of ClassGBPlatformGNSSData)
                                Dim j As Integer = 0
                                Do While j < totalNum
                                    Dim gnss As New ClassGBPlatformGNSSData
                                    If gnss.FromBytes(pfEXGMSG.SubData, index + j * 36) Then
                                        subDataList.Add(gnss)
                                    End If
                                    j += 1
                                Loop
                                RaiseEvent RecDOWN_EXG_MSG_HISTORY_ARCOSSAREA(sender, mc, pfEXGMSG, subDataList)
                                logSb.AppendFormat("车辆定位信息交换补发，共{0}条", totalNum)
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_APPLY_HISGNSSDATA_ACK
                                ' The one-byte result is raised as an event only; no reply is
                                ' sent.
                                Dim requestResult As EnumGBDownPlatformExgMsgApplyHISGNSSDATAACK = pfEXGMSG.SubData(0)
                                RaiseEvent RecDOWN_EXG_MSG_APPLY_HISGNSSDATA_ACK(sender, mc, pfEXGMSG, requestResult)
                                logSb.AppendFormat("补发车辆定位信息应答,原因{0}", System.Enum.GetName(GetType(EnumGBDownPlatformExgMsgApplyHISGNSSDATAACK), requestResult))

                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_CAR_INFO
                                '车辆上报静态信息， 第1字节数据类型包括： 0x1: 表示客车、 0x2：货车
                                Dim rsp As New ClassGBPlatformTrackVehicleInfo
                                ' A record that parses as freight goes to the track event.
                                ' Anything else, including a failed track parse, is parsed as a
                                ' bus record, and the bus event is raised without checking that
                                ' parse.
                                If rsp.FromBytes(pfEXGMSG.SubData) AndAlso rsp.Trans_Type = TransType.道路货物运输 Then
                                    RaiseEvent RecDOWN_EXG_MSG_CAR_INFOTrack(sender, mc, pfEXGMSG, rsp)
                                    logSb.AppendFormat("交换车辆静态信息track", rsp.ToString())
                                Else
                                    Dim rsp1 As New ClassGBPlatformBusVehicleInfo
                                    rsp1.FromBytes(pfEXGMSG.SubData)
                                    RaiseEvent RecDOWN_EXG_MSG_CAR_INFOBus(sender, mc, pfEXGMSG, rsp1)
                                    logSb.AppendFormat("交换车辆静态信息bus", rsp1.ToString())
                                End If
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_RETURN_STARTUP
                                Dim returnReason As EnumGBDownPlatformExgMsgReturnStartUPReason = pfEXGMSG.SubData(0)
                                ' The acknowledgement goes out on the receiving connection before
                                ' the event fires, so subscribers cannot change or suppress it.
                                Batch_Send_UP_EXG_MSG_RETURN_STARTUP_ACK(pfEXGMSG.VehicleNo, pfEXGMSG.CarColor, mc.TITCP)
                                RaiseEvent RecDOWN_EXG_MSG_RETURN_STARTUP(sender, mc, pfEXGMSG, returnReason)
                                logSb.AppendFormat("启动车辆定位信息交换请求,原因{0}", System.Enum.GetName(GetType(EnumGBDownPlatformExgMsgReturnStartUPReason), returnReason))
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_RETURN_END
                                Dim returnReason As EnumGBDownPlatformExgMsgReturnEndReason = pfEXGMSG.SubData(0)
                                Batch_Send_UP_EXG_MSG_RETURN_End_ACK(pfEXGMSG.VehicleNo, pfEXGMSG.CarColor, mc.TITCP)
                                RaiseEvent RecDOWN_EXG_MSG_RETURN_END(sender, mc, pfEXGMSG, returnReason)
                                logSb.AppendFormat("结束车辆定位信息交换请求,原因{0}", System.Enum.GetName(GetType(EnumGBDownPlatformExgMsgReturnEndReason), returnReason))
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_APPLY_FOR_MONITOR_STARTUP_ACK
                                Dim replyResult As EnumGBDownPlatformExgMsgApplyForMonitorStartUpACK = pfEXGMSG.SubData(0)
                                RaiseEvent RecDOWN_EXG_MSG_APPLY_FOR_MONITOR_STARTUP_ACK(sender, mc, pfEXGMSG, replyResult)
                                logSb.AppendFormat("申请交换指定车辆定位信息应答,原因{0}", System.Enum.GetName(GetType(EnumGBDownPlatformExgMsgApplyForMonitorStartUpACK), replyResult))
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_APPLY_FOR_MONITOR_END_ACK
                                Dim replyResult As EnumGBDownPlatformExgMsgApplyForMonitorEndACK = pfEXGMSG.SubData(0)
                                RaiseEvent RecDOWN_EXG_MSG_APPLY_FOR_MONITOR_END_ACK(sender, mc, pfEXGMSG, replyResult)
                                logSb.AppendFormat("取消交换指定车辆定位信息应答,原因{0}", System.Enum.GetName(GetType(EnumGBDownPlatformExgMsgApplyForMonitorEndACK), replyResult))
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_REPORT_DRIVER_INFO
                                ' Replies only when the plate is found. The owner name and owner
                                ' id fill the driver name and id fields, and licence and
                                ' organization are sent blank. An unknown plate gets no reply and
                                ' no log entry.
                                Dim vehicleInfo As ClassVehicleInfo = ModuleFuctions.GetVehicleInfoByVno(pfEXGMSG.VehicleNo, _vehicleInfoHash)
                                If vehicleInfo IsNot Nothing Then
                                    Batch_Send_UP_EXG_MSG_REPORT_DRIVER_INFO_ACK(pfEXGMSG.VehicleNo, vehicleInfo.CarColor, mc.TITCP, vehicleInfo.Owner, vehicleInfo.OwnerId, "", "")
                                End If
                            Case GBUpPlatformSubDataType.DOWN_EXG_MSG_TAKE_EWAYBILL
                                ' A found vehicle gets an e-waybill reply with an empty bill,
                                ' which encodes as a zero length with no content.
                                Dim vehicleInfo As ClassVehicleInfo = ModuleFuctions.GetVehicleInfoByVno(pfEXGMSG.VehicleNo, _vehicleInfoHash)
                                If vehicleInfo IsNot Nothing Then
                                    Batch_Send_UP_EXG_MSG_TAKE_EWAYBILL_ACK(pfEXGMSG.VehicleNo, vehicleInfo.CarColor, mc.TITCP, "")
                                End If
                        End Select
                        ' Sub-types that added nothing to logSb still log the parsed message's
                        ' ToString here when logging is on.
                        If _writeLog Then
                            My.Application.Log.WriteEntry(pfEXGMSG.ToString() & logSb.ToString)
                        End If
                    Case GBUpPlatFormDataType.DOWN_PLATFORM_MSG
                        Dim pfmsg As New ClassGBPlatFormMsg
                        ' As with exchange messages, a failed parse ends the handler without
                        ' logging.
                        If pfmsg.FromBytes(mc) = False Then
                            Exit Sub
                        End If
                        Select Case pfmsg.SubDataType
                            Case GBUpPlatformSubDataType.DOWN_PLATFORM_MSG_POST_QUERY_ACK
                                Dim postQueryAck As New ClassGBPlatFormMsgBody
                                If postQueryAck.FromBytes(pfmsg.SubData) = False Then
                                    '解析错误
                                    Exit Select
                                End If
                                '收到下级平台或者业主的巡检,直接保存到数据库
                                If _systemUserinfo IsNot Nothing Then
                                    Dim infostring As String
                                    infostring = postQueryAck.Info
                                    ' ASCII comma and semicolon are replaced with their full-width
                                    ' forms, and tilde with a hyphen, so the forwarded text
                                    ' contains none of those three characters.
                                    infostring = infostring.Replace(",", "，")
                                    infostring = infostring.Replace(";", "；")
                                    infostring = infostring.Replace("~", "-")
                                    My.Application.Log.WriteEntry(String.Format("收到巡检信息：ID:{0}，长度：{1}，内容：{2}", postQueryAck.InfoID, postQueryAck.InfoLen, infostring))
                                    ' ClassSendMsg fields are reused as carriers: MyRemoteHostIP
                                    ' holds the cleaned text and MyRemotePort holds the info id.
                                    Dim summsg As New ClassSendMsg
                                    With summsg
                                        .MyProtocolNo = AckInfo.postquery
                                        .MyRecDate = Now
                                        .MyRemoteHostIP = infostring   '存信息的内容
                                        .MyRemotePort = postQueryAck.InfoID
                                    End With
                                    RaiseEvent RecDOWN_PLATFORM_MSG_POST_QUERY_REQ(sender, mc, summsg, postQueryAck)
                                End If
                            Case GBUpPlatformSubDataType.DOWN_PLATFORM_MSG_INFO
                                Dim infoRsp As New ClassGBPlatFormMsgBody
                                If infoRsp.FromBytes(pfmsg.SubData) = False Then
                                    '解析错误
                                    Exit Select
                                End If
                                '收到下级平台或者业主的消息报
                                If _systemUserinfo IsNot Nothing Then
                                    Dim infostring As String
                                    infostring = infoRsp.Info
                                    infostring = infostring.Replace(",", "，")
                                    infostring = infostring.Replace(";", "；")
                                    infostring = infostring.Replace("~", "-")

                                    My.Application.Log.WriteEntry(String.Format("收到报文信息：ID:{0}，长度：{1}，内容：{2}", infoRsp.InfoID, infoRsp.InfoLen, infostring))

                                    Dim summsg As New ClassSendMsg
                                    With summsg
                                        .MyProtocolNo = AckInfo.postquery
                                        .MyRecDate = Now
                                        .MyRemoteHostIP = infostring
                                        .MyRemotePort = infoRsp.InfoID
                                    End With
                                    RaiseEvent RecDOWN_PLATFORM_MSG_INFO_REQ(sender, mc, summsg)
                                    ' Unlike the post-query branch, an info message is
                                    ' acknowledged, on the main link and after the event. Without
                                    ' _systemUserinfo no acknowledgement goes out.
                                    Batch_Send_Up_PlatForm_Msg_Info_Ack(Me.mainLinkTITCP, infoRsp.InfoID)
                                End If
                        End Select
                    Case GBUpPlatFormDataType.DOWN_WARN_MSG
                        Dim pfmsg As New ClassGBPlatformExgMsg
                        If pfmsg.FromBytes(mc) = False Then
                            Exit Sub
                        End If
                        Select Case pfmsg.SubDataType
                            Case GBUpPlatformSubDataType.DOWN_WARN_MSG_URGE_TODO_REQ
                                Dim rsp As New ClassGBPlatformAlermMsgREQ
                                If rsp.FromBytes(pfmsg.SubData) = False Then
                                    Exit Select
                                End If
                                ' The plate comes from the outer message and is copied into the
                                ' parsed request, so the summary and event subscribers can see it.
                                rsp.Vno = pfmsg.VehicleNo
                                With rsp
                                    Dim infostring As String = String.Format("报警督办信息--车牌号：{9}信息来源：{0}，报警类型：{1}，报警时间：{2}，督办ID:{3}，截止时间：{4}，级别：{5}，督办人：{6}，电话：{7}，电子邮件：{8}，回复时请以报警开头",
                                    .WarnSrc, System.Enum.GetName(GetType(EnumGBAlarm), .WarnType), .AlertDate, .SupervisionID, .SupervisionEndTime, System.Enum.GetName(GetType(EnumGBPlatformSuperVisionLevel), .supervisionLevel), .supervisor, .supervisorTel, .supervisorEmail, rsp.Vno)
                                    '收到下级平台或者业主的报警督办,直接保存到报警督办消息
                                    If _systemUserinfo IsNot Nothing Then
                                        infostring = infostring.Replace(",", "，")
                                        infostring = infostring.Replace(";", "；")
                                        infostring = infostring.Replace("~", "-")
                                        Dim summsg As New ClassSendMsg
                                        With summsg
                                            .MyProtocolNo = AckInfo.postquery
                                            .MyRecDate = Now
                                            .MyRemoteHostIP = infostring
                                            .MyRemotePort = rsp.SupervisionID
                                        End With
                                        ' MyRemotePort carries the supervision id, which
                                        ' Batch_Send_Up_Warn_Msg_Urge_Todo_ACK needs when
                                        ' answering.
                                        RaiseEvent RecDown_WARN_MSG_URGE_TODO_REQ(sender, mc, summsg, rsp)
                                    End If
                                End With
                            Case GBUpPlatformSubDataType.DOWN_WARN_MSG_INFORM_TIPS
                                ' Inform tips and exchange inform build the same summary text and
                                ' differ only in the event raised.
                                Dim rsp As New ClassGBPlatformAlermMsgBasic
                                If rsp.FromBytes(pfmsg.SubData) = False Then
                                    Exit Select
                                End If
                                With rsp
                                    Dim infostring As String = String.Format("报警预警信息--车牌号：{4}信息来源：{0}，报警类型：{1}，报警时间：{2}，报警内容：{3}，回复时请以报警开头",
                                    .WarnSrc, System.Enum.GetName(GetType(EnumGBAlarm), .WarnType), .AlertDate, .WarnContent, pfmsg.VehicleNo)
                                    '报警预警
                                    '收到下级平台或者业主的报警预警,直接保存到报警督办消息
                                    If _systemUserinfo IsNot Nothing Then
                                        infostring = infostring.Replace(",", "，")
                                        infostring = infostring.Replace(";", "；")
                                        infostring = infostring.Replace("~", "-")
                                        Dim summsg As New ClassSendMsg
                                        With summsg
                                            .MyProtocolNo = AckInfo.postquery
                                            .MyRecDate = Now
                                            .MyRemoteHostIP = infostring
                                            ' Zero because these warnings carry no supervision id
                                            ' to answer.
                                            .MyRemotePort = 0
                                        End With
                                        RaiseEvent RecDown_WARN_MSG_INFORM_TIPS(sender, mc, summsg)
                                    End If
                                End With
                            Case GBUpPlatformSubDataType.DOWN_WARN_MSG_EXG_INFORM
                                Dim rsp As New ClassGBPlatformAlermMsgBasic
                                If rsp.FromBytes(pfmsg.SubData) = False Then
                                    Exit Select
                                End If
                                With rsp
                                    Dim infostring As String = String.Format("报警预警信息--车牌号：{4}信息来源：{0}，报警类型：{1}，报警时间：{2}，报警内容：{3}，回复时请以报警开头",
                                    .WarnSrc, System.Enum.GetName(GetType(EnumGBAlarm), .WarnType), .AlertDate, .WarnContent, pfmsg.VehicleNo)
                                    '报警预警
                                    '收到下级平台或者业主的报警预警,直接保存到报警督办消息
                                    If _systemUserinfo IsNot Nothing Then
                                        infostring = infostring.Replace(",", "，")
                                        infostring = infostring.Replace(";", "；")
                                        infostring = infostring.Replace("~", "-")
                                        Dim summsg As New ClassSendMsg
                                        With summsg
                                            .MyProtocolNo = AckInfo.postquery
                                            .MyRecDate = Now
                                            .MyRemoteHostIP = infostring
                                            .MyRemotePort = 0
                                        End With
                                        RaiseEvent RecDown_WARN_MSG_EXG_INFORM(sender, mc, summsg)
                                    End If
                                End With
                        End Select
                    Case GBUpPlatFormDataType.DOWN_CTRL_MSG
                        Try
                            ' Every control message is logged under the photo label before
                            ' parsing, whatever its sub-type. Sub-type handling is left to
                            ' RecDOWN_CTRL_MSG subscribers.
                            My.Application.Log.WriteEntry("收到拍照请求--" & BitConverter.ToString(mc.Msgbody))
                            Dim pfmsg As New ClassGBPlatformExgMsg
                            If pfmsg.FromBytes(mc) = False Then
                                Exit Sub
                            End If
                            ' The parsed wrapper is passed on as is; subscribers pick the matching
                            ' Batch_Slave_Rec_Down_Ctrl_Msg_ parser by sub-type.
                            RaiseEvent RecDOWN_CTRL_MSG(sender, mc, pfmsg)
                        Catch ex As Exception
                            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DOWN_CTRL_MSG_Slave")
                        End Try
                    Case GBUpPlatFormDataType.DOWN_BASE_MSG
                        Try
                            Dim pfmsg As New ClassGBPlatformExgMsg
                            If pfmsg.FromBytes(mc) = False Then
                                Exit Sub
                            End If
                            Select Case pfmsg.SubDataType
                                Case GBUpPlatformSubDataType.DOWN_BASE_MSG_VEHICLE_ADDED
                                    ' Leading and trailing spaces are trimmed from the plate
                                    ' before the lookup.
                                    Dim vno As String = Trim(pfmsg.VehicleNo)
                                    '车辆基本信息：参见8.3，查询对应的车辆信息，返回投递车辆信息，格式：车牌号,业户ID,终端手机号,终端生产商
                                    Dim vehicleInfo As ClassVehicleInfo
                                    vehicleInfo = ModuleFuctions.GetVehicleInfoByVno(vno, _vehicleInfoHash)
                                    If vehicleInfo IsNot Nothing Then
                                        Dim tvt As TransType
                                        ' Vehicle model codes map to passenger or freight
                                        ' transport. Any other code leaves tvt at the enum's
                                        ' default value.
                                        Select Case vehicleInfo.CarModel
                                            Case "11", "15", "10", "13", "12", "16"
                                                tvt = TransType.道路旅客运输
                                            Case "32", "21", "37", "31", "20", "36", "34", "30", "22", "23"
                                                tvt = TransType.道路货物运输
                                        End Select
                                        Dim basic As String = ModuleUpPlatform.ConvertVehicleStatusInfoToString(vehicleInfo.VehicleNO, vehicleInfo.CarColor, vehicleInfo.CarModel, tvt, vehicleInfo.Yzbm, vehicleInfo.Vsn, vehicleInfo.GongSi,
                                                  vehicleInfo.OwnerMobileTelephone)
                                        ' The reply goes out on the main link, with plate and
                                        ' color taken from the local record rather than from the
                                        ' request.
                                        Batch_Send_Up_Base_Msg_Added_ACK(vehicleInfo.VehicleNO, vehicleInfo.CarColor, basic, Me.mainLinkTITCP)
                                    Else
                                        ' Logs the plate, the requested color and the table size,
                                        ' so a lookup miss can be told apart from an empty table.
                                        My.Application.Log.WriteEntry("没有找到车辆：" & vno & "--" & pfmsg.CarColor & "count:" & _vehicleInfoHash.Count)
                                    End If
                            End Select
                        Catch ex As Exception
                            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GBUpPlatFormDataType.DOWN_BASE_MSG-slave")
                        End Try
                    ' Empty cases keep these up-direction ids out of the Else branch, so they are
                    ' neither parsed as video nor forwarded.
                    Case GBUpPlatFormDataType.UP_EXG_MSG
                    Case GBUpPlatFormDataType.UP_DISCONNECT_INFOR
                    Case GBUpPlatFormDataType.UP_CTRL_MSG
                    Case Else
                        ' Routing uses the flag from the latest BatchRecMsg call: False parses
                        ' video messages locally, and True passes the packet on untouched.
                        If _isTransitVideoEnabled = False Then
                            BatchOtherPlatformDataType(sender, mc)
                        Else
                            RaiseEvent RecDown_NeedSendToTransitServer(sender, mc)
                        End If

                End Select
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchRecSlaveMsg_RecEntirePacket")
        End Try
    End Sub
    ''' <summary>
    ''' Parses video messages. Each starts with the same 24-byte prefix of a 21-byte plate, a 1-byte
    ''' color and a 2-byte sub-type, so sub-type fields begin at offset 24. Replies are sent on the
    ''' main link through the BatchSendUp senders below.
    ''' </summary>
    Private Sub BatchOtherPlatformDataType(sender As Object, mc As MsgContentPlatform)
        Try
            With mc
                Select Case .MsgID
                    Case GBUpPlatFormDataType.Down_RealVideo_Msg_video
                        Dim index As Integer = 0
                        Dim vno As String = ModulePacket.GetStringFromByteArray(.Msgbody, 21, index)
                        index += 21
                        Dim vcolor As EnumCarColor = .Msgbody(index)
                        index += 1
                        Dim subDataType As GBUpPlatformSubDataType = ModulePacket.GetShortFromByteArray(.Msgbody, index)
                        index += 2
                        Select Case subDataType
                            ' Fields: a 4-byte disk id, a 1-byte channel and a 1-byte type, then a
                            ' 64-byte authorize code at offset 30. A code matching neither current
                            ' code gets an error ack and no event. A match raises the event first
                            ' and then sends a success ack carrying the video server address.
                            Case GBUpPlatformSubDataType.Down_RealVideo_Msg_Startup_video
                                Dim diskID As Integer = ModulePacket.GetInt32FromByteArray(
                                    .Msgbody, index)
                                index += 4
                                Dim channelId As EnumGBAVLogicalChannelID = .Msgbody(index)
                                index += 1
                                Dim AVType As EnumGBVideoResourceType = .Msgbody(index)
                                index += 1
                                Dim authorizeCode As String = ModulePacket.GetStringFromByteArray(
                                    .Msgbody, 64, index)
                                If authorizeCode <> Me.currentAreaAuthorizeCode And authorizeCode <> Me.crossAreaAuthorizeCode Then
                                    BatchSendUpRealvideoMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.时效口令错误, GBUpPlatformSubDataType.Up_RealVideo_Msg_Startup_Ack_video)
                                    Exit Sub
                                End If
                                RaiseEvent RecDown_RealVideo_Msg_StartUp(sender, mc, vno, channelId, AVType)
                                BatchSendUpRealvideoMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.成功, GBUpPlatformSubDataType.Up_RealVideo_Msg_Startup_Ack_video)
                            ' Ending a stream has no authorize check. The event fires, then an ack
                            ' with the session-ended result is sent under the end-ack sub-type.
                            Case GBUpPlatformSubDataType.Down_RealVideo_Msg_End_video
                                Dim diskID As Integer = ModulePacket.GetInt32FromByteArray(
                                    .Msgbody, index)
                                index += 4
                                Dim channelId As EnumGBAVLogicalChannelID = .Msgbody(index)
                                index += 1
                                Dim AVType As EnumGBVideoResourceType = .Msgbody(index)
                                index += 1
                                RaiseEvent RecDown_RealVideo_Msg_End(sender, mc, vno, channelId, AVType)
                                BatchSendUpRealvideoMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.会话结束, GBUpPlatformSubDataType.Up_RealVideo_Msg_End_Ack_video)
                        End Select
                    Case GBUpPlatFormDataType.Up_RealVideo_Msg_video
                    Case GBUpPlatFormDataType.Down_Authorize_Msg_video
                    Case GBUpPlatFormDataType.Up_Authorize_Msg_video
                    Case GBUpPlatFormDataType.Down_Search_Msg_video
                        Dim index As Integer = 0
                        Dim vno As String = ModulePacket.GetStringFromByteArray(.Msgbody, 21, index)
                        index += 21
                        Dim vcolor As EnumCarColor = .Msgbody(index)
                        index += 1
                        Dim subDataType As GBUpPlatformSubDataType = ModulePacket.GetShortFromByteArray(.Msgbody, index)
                        index += 2
                        Select Case subDataType
                            ' Reply to an earlier resource-list upload; it is only logged. The
                            ' item count byte sits at offset 29.
                            Case GBUpPlatformSubDataType.Down_FileList_Msg_Ack_video
                                Dim queryNo As Integer = ModulePacket.GetInt32FromByteArray(
                                                 .Msgbody, index)
                                index += 4
                                Dim result As EnumGBVideoRealVideoReqResult = .Msgbody(index)
                                index += 1
                                Dim itemNum As Byte = .Msgbody(index)
                                My.Application.Log.WriteEntry(String.Format("主动上传音视频资源目录应答,vno:{0}, vehicleColor:{1}, result:{2}, itemNum:{3}",
                                                                            vno, vcolor, System.Enum.GetName(GetType(EnumGBVideoRealVideoReqResult), result), itemNum))
                            ' The request record is parsed at offset 28 and taken as 28 bytes
                            ' long, so the authorize code is read at offset 56. Both outcomes
                            ' reply with an empty list. A failed record parse sends no reply at
                            ' all.
                            Case GBUpPlatformSubDataType.Down_RealVideo_FileList_Req_video
                                Dim diskID As Integer = ModulePacket.GetInt32FromByteArray(
                                                 .Msgbody, index)
                                index += 4
                                Dim req As New ClassGBVideoResourcesListFormatReq
                                If req.FromBytesUtc(.Msgbody, index) Then
                                    index += 28
                                    Dim authorizeCode As String = ModulePacket.GetStringFromByteArray(
                                        .Msgbody, 64, index)
                                    If authorizeCode = Me.currentAreaAuthorizeCode Or authorizeCode = Me.crossAreaAuthorizeCode Then

                                        RaiseEvent RecDown_RealVideo_FileList_Req(sender, mc, vno, req)
                                        BatchSendUpRealvideoFileListReqAck(vno, vcolor, EnumGBVideoRealVideoReqResult.成功, GBUpPlatformSubDataType.Up_RealVideo_FileList_Req_Ack_video, New List(Of ClassGBVideoResourcesListFormatReq))
                                    Else
                                        BatchSendUpRealvideoFileListReqAck(vno, vcolor, EnumGBVideoRealVideoReqResult.时效口令错误, GBUpPlatformSubDataType.Up_RealVideo_FileList_Req_Ack_video, New List(Of ClassGBVideoResourcesListFormatReq))
                                    End If
                                End If
                        End Select
                    Case GBUpPlatFormDataType.Up_Search_Msg_video
                    Case GBUpPlatFormDataType.Up_Playback_Msg_video
                    Case GBUpPlatFormDataType.Down_Playback_Msg_video
                        Dim index As Integer = 0
                        Dim vno As String = ModulePacket.GetStringFromByteArray(.Msgbody, 21, index)
                        index += 21
                        Dim vcolor As EnumCarColor = .Msgbody(index)
                        index += 1
                        Dim subDataType As GBUpPlatformSubDataType = ModulePacket.GetShortFromByteArray(.Msgbody, index)
                        index += 2
                        Select Case subDataType
                            ' The playback record is parsed at offset 28 and taken as 20 bytes
                            ' long, which puts the code at offset 48. The ack carries the video
                            ' server address only on success.
                            Case GBUpPlatformSubDataType.Down_Playback_Msg_Startup_video  '主动上传音视频回放
                                Dim sessionID As Integer = ModulePacket.GetInt32FromByteArray(
                                    .Msgbody, index)
                                index += 4
                                Dim req As New ClassGBVideoResourcesListFormatReq
                                If req.FromBytesPlayBack(.Msgbody, index) Then
                                    index += 20
                                    Dim authorizeCode As String = ModulePacket.GetStringFromByteArray(.Msgbody, 64, index)
                                    If authorizeCode = Me.currentAreaAuthorizeCode Or authorizeCode = Me.crossAreaAuthorizeCode Then
                                        RaiseEvent RecDown_Playback_Msg_Startup(sender, mc, vno, req)
                                        BatchSendUpPlayBackMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.成功, GBUpPlatformSubDataType.Up_Playback_Msg_Startup_Ack_video)
                                    Else
                                        BatchSendUpPlayBackMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.时效口令错误, GBUpPlatformSubDataType.Up_Playback_Msg_Startup_Ack_video)
                                    End If
                                End If
                            Case GBUpPlatformSubDataType.Down_Playback_Msg_Control_video       '主动上传音视频控制通知
                                Dim sessionID As Integer = ModulePacket.GetInt32FromByteArray(
                                    .Msgbody, index)
                                index += 4
                                Dim playBackControl As EnumGBVideoPlayBackControl = .Msgbody(index)
                                index += 1
                                Dim playSpeed As EnumGBVideoPlaySpeed = .Msgbody(index)
                                index += 1
                                ' The time defaults to now and is read from the body only for the
                                ' drag-playback control.
                                Dim playTime As DateTime = Now
                                If playBackControl = EnumGBVideoPlayBackControl.拖动回放 Then
                                    playTime = ModulePacket.GetDateFromUtc(.Msgbody, index)
                                End If
                                RaiseEvent RecDown_Playback_Msg_Control(sender, mc, vno, playBackControl, playSpeed, playTime)

                        End Select
                    Case GBUpPlatFormDataType.Down_Download_Msg_video
                        Dim index As Integer = 0
                        Dim vno As String = ModulePacket.GetStringFromByteArray(.Msgbody, 21, index)
                        index += 21
                        Dim vcolor As EnumCarColor = .Msgbody(index)
                        index += 1
                        Dim subDataType As GBUpPlatformSubDataType = ModulePacket.GetShortFromByteArray(.Msgbody, index)
                        index += 2
                        Select Case subDataType

                            ' The return record is parsed at offset 28 and taken as 32 bytes long,
                            ' which puts the code at offset 60. On a match only the event is
                            ' raised, and no startup ack is sent from here. A mismatch is answered
                            ' with session id 0.
                            Case GBUpPlatformSubDataType.Down_Download_Msg_Startup_video '文件下载请求: union{车载视频文件回传时回传视频表b36端口+b37″文件列表””流水号(4B)   +  资源列表(变)
                                Dim sessionID As Integer = ModulePacket.GetInt32FromByteArray(.Msgbody, index)
                                index += 4
                                Dim req As New ClassGBVideoResourcesListFormatRet
                                If req.FromBytesUtc(.Msgbody, index) Then
                                    index += 32
                                    Dim authorizeCode As String = ModulePacket.GetStringFromByteArray(
                           .Msgbody, 64, index)
                                    If authorizeCode = Me.currentAreaAuthorizeCode Or authorizeCode = Me.crossAreaAuthorizeCode Then

                                        RaiseEvent RecDown_Download_Msg_Startup(sender, mc, vno, req)

                                    Else
                                        BatchSendUpDownLoadMsgStartupAck(vno, vcolor, EnumGBVideoRealVideoReqResult.时效口令错误, GBUpPlatformSubDataType.Up_Download_Msg_Startup_Ack_video, 0)

                                    End If
                                End If
                            Case GBUpPlatformSubDataType.Down_Download_Msg_Control_video

                                Dim sessionID As Integer = ModulePacket.GetInt32FromByteArray(
                           .Msgbody, index)
                                index += 4
                                ' The 2-byte value read here is what the event receives in its
                                ' sessionID parameter.
                                Dim playBySlice As UInt16 = ModulePacket.GetShortFromByteArray(
                            .Msgbody, index)
                                index += 2
                                Dim playMode As EnumGBVideoPlayMode = .Msgbody(index)
                                RaiseEvent RecDown_Download_Msg_Control(sender, mc, vno, playBySlice, playMode)

                            ' Fields after the prefix: a 4-byte session, a 1-byte result and a
                            ' 2-byte file session id; the event receives the result and the file
                            ' session id.
                            Case GBUpPlatformSubDataType.Up_Download_Msg_End_Inform_Ack_video
                                Dim sessionID As Integer = ModulePacket.GetInt32FromByteArray(.Msgbody,
                                                                                                         index)
                                index += 4



                                Dim result As EnumGBVideoRealVideoReqResult = .Msgbody(index)
                                index += 1

                                Dim filesessionID As UInt16 = ModulePacket.GetShortFromByteArray(.Msgbody,
                                                       index)

                                RaiseEvent RecUp_Download_Msg_End_Inform_Ack(sender, mc, vno, result, filesessionID)



                        End Select
                    Case GBUpPlatFormDataType.Up_Download_Msg_video
                    Case Else
                        ' Unknown ids are logged by name and otherwise dropped.
                        My.Application.Log.WriteEntry("收到未解析：" & System.Enum.GetName(GetType(GBUpPlatFormDataType), mc.MsgID))

                End Select
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchOtherPlatformDataType")
        End Try
    End Sub
    ''' <summary>
    ''' The parser reports malformed packets here. They are logged as hex and dropped, and nothing
    ''' is sent back.
    ''' </summary>
    Private Sub batchRecMsgUpPlatForm_RecErrorPacket(sender As Object, recBytes() As Byte) Handles batchRecMsgUpPlatForm.RecErrorPacket
        My.Application.Log.WriteEntry(String.Format("rec error packet:{0}", BitConverter.ToString(recBytes)))
    End Sub
    ''' <summary>
    ''' Replaces both authorize codes and announces them on the main link. The codes change before
    ''' the message is built, so if building or sending throws, incoming video requests are checked
    ''' against codes the peer has not received. Body: a 2-byte value, the platform id, then both
    ''' 64-character codes.
    ''' </summary>
    Private Sub generatePwdTimer_TimeArrial(o As Object, tag As Object) Handles generatePwdTimer.TimeArrial
        Try
            currentAreaAuthorizeCode = ModulePublicFunction.GenerateRandomString(64)
            crossAreaAuthorizeCode = ModulePublicFunction.GenerateRandomString(64)
            Dim b(141 - 1) As Byte
            Dim index As Integer = 0
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertShortToArray(5889)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            ' No width is given, so the id's full encoded length is copied and every later field
            ' shifts with it.
            itemdata = ModulePacket.ConvertStringToArray(_videoPlatformId)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            itemdata = ModulePacket.ConvertStringToArray(Me.currentAreaAuthorizeCode)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            itemdata = ModulePacket.ConvertStringToArray(Me.crossAreaAuthorizeCode)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            ' Sent with the shared serial on the main link field, so the main link must be set
            ' before the first timer event.
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Authorize_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "generatePwdTimer_TimeArrial")
        End Try
    End Sub
    ''' <summary>
    ''' Fixed 29-byte body: the 24-byte prefix, a 4-byte length of 1 and the result byte, sent on
    ''' the main link.
    ''' </summary>
    Public Sub BatchSendUpDownloadMsgControlAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType)
        Try
            Dim b(21 + 1 + 2 + 4 + 1 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            ' The length counts only the single result byte that follows.
            subindex = 1
            itemdata = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = result
            index += 1
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Download_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpDownloadMsgControlAck")
        End Try
    End Sub
    ''' <summary>
    ''' Same 29-byte layout as the download control ack, framed as a playback message.
    ''' </summary>
    Public Sub BatchSendUpPlayBackControlAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType)
        Try
            Dim b(21 + 1 + 2 + 4 + 1 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            subindex = 1
            itemdata = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = result
            index += 1
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Playback_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpPlayBackControlAck")
        End Try
    End Sub
    Public Sub BatchSendUpDownLoadMsgEndInform(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType, session_ID As UInt16, ftpServerIp As String, ftpServerPort As Integer, userName As String, pwd As String, filePath As String)
        Try


            ' The 28-byte prefix is followed by 308 bytes: result, a 2-byte session, a 32-byte
            ' server address, a 2-byte port, a 49-byte user, a 22-byte password and a 200-byte
            ' path.
            Dim b(21 + 1 + 2 + 4 + 1 + 2 + 32 + 2 + 49 + 22 + 200 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            ' 1 + 2 + 32 + 2 + 49 + 22 + 200 = 308, matching the bytes written after the length
            ' field.
            subindex = 1 + 2 + 32 + 2 + 49 + 22 + 200
            itemdata = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = result
            index += 1
            '		实时音视频传输类型	车载视频文件回传时回传视频表b36端口+b37″文件列表L=1+L+1″	1	无符号整数	
            itemdata = ModulePacket.ConvertShortToArray(session_ID)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '	结果	当“实时音视频传输应答”+“传输类型”=0 时，内容为 FTP 服务器 IP 地址，若收到的传输类型不大于 0 时，内容直接为实时音视频传输结果	32req.FileList[0].ServerIPAdder	
            itemdata = ModulePacket.ConvertStringToArray(ftpServerIp, 32)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '	结果	FTP 服务器端口	2	无符号数	
            itemdata = ModulePacket.ConvertShortToArray(ftpServerPort)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length

            '	结果	FTP 服务器用户名	49	字符串	
            itemdata = ModulePacket.ConvertStringToArray(userName, 49)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '		FTP 服务器密码	22	字符串	
            itemdata = ModulePacket.ConvertStringToArray(pwd, 22)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '	FTP 服务器文件路径	200	字符串	
            itemdata = ModulePacket.ConvertStringToArray(filePath, 200)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Download_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpDownLoadMsgEndInform")
        End Try
    End Sub
    ''' <summary>
    ''' 31 bytes: the prefix, a length of 3, the result byte and the 2-byte session id.
    ''' </summary>
    Public Sub BatchSendUpDownLoadMsgStartupAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType, session_ID As UInt16)
        Try
            Dim b(21 + 1 + 2 + 4 + 1 + 2 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            subindex = 1 + 2
            itemdata = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = result
            index += 1
            '		实时音视频传输类型	车载视频文件回传时回传视频表b36端口+b37″文件列表L=1+L+1″	1	无符号整数	
            itemdata = ModulePacket.ConvertShortToArray(session_ID)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Download_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpDownLoadMsgStartupAck")
        End Try
    End Sub
    Public Sub BatchSendUpPlayBackMsgStartupAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType)
        Try
            ' 63 bytes with a length of 35. Here the address and port come before the result byte:
            ' on success they are the video server's, otherwise a blank 32-byte address and port
            ' 0.
            Dim b(21 + 1 + 2 + 4 + 35 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            subindex = 1 + 2 + 32
            itemdata = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            '		实时音视频传输类型	车载视频文件回传时回传视频表b36端口+b37″文件列表L=1+L+1″	1	无符号整数	
            If result = EnumGBVideoRealVideoReqResult.成功 Then
                itemdata = ModulePacket.ConvertStringToArray(_videoServerIP, 32)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
                itemdata = ModulePacket.ConvertShortToArray(_videoServerPort)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
            Else
                itemdata = ModulePacket.ConvertStringToArray("", 32)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
                itemdata = ModulePacket.ConvertShortToArray(0)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
            End If
            '	结果	当“实时音视频传输应答”+“传输类型”=0 时，内容为 FTP 服务器 IP 地址，若收到的传输类型不大于 0 时，内容直接为实时音视频传输结果	32req.FileList[0].ServerIPAdder	
            b(index) = result
            index += 1
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Playback_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpPlayBackMsgStartupAck")
        End Try
    End Sub
    Public Sub BatchSendUpRealvideoMsgStartupAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType)
        Try
            ' Starts at 29 bytes, the prefix plus a 4-byte length and the result. On success it
            ' grows by 34 to 63 bytes with length 35, written as result, address, port. Otherwise
            ' it stays at 29 bytes with length 1.
            Dim b(21 + 1 + 2 + 5 - 1) As Byte
            Dim index As Integer = 0
            Dim subindex As Integer
            Dim itemdata As Byte()
            itemdata = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            b(index) = vehicleColor
            index += 1
            itemdata = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemdata, 0, b, index, itemdata.Length)
            index += itemdata.Length
            If result = EnumGBVideoRealVideoReqResult.成功 Then
                ' Resize keeps the bytes already written, so the plate, color and sub-type survive
                ' the growth.
                Array.Resize(b, b.Length + 32 + 2)
                subindex = 1 + 32 + 2
                itemdata = ModulePacket.ConvertInt32ToArray(subindex)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
                b(index) = result
                index += 1
                itemdata = ModulePacket.ConvertStringToArray(_videoServerIP, 32)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
                itemdata = ModulePacket.ConvertShortToArray(_videoServerPort)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
            Else
                subindex = 1
                itemdata = ModulePacket.ConvertInt32ToArray(subindex)
                Array.Copy(itemdata, 0, b, index, itemdata.Length)
                index += itemdata.Length
                b(index) = result
                index += 1
            End If
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_RealVideo_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpRealvideoMsgStartupAck")
        End Try
    End Sub
    ''' <summary>
    ''' Joins each item's ToBytesUtc output, then frames 33 fixed bytes plus that data: the prefix,
    ''' a length of 5 plus the data, the result byte, a 4-byte item count and the items. Example: an
    ''' empty list gives a 33-byte frame with length 5 and count 0.
    ''' </summary>
    Public Sub BatchSendUpRealvideoFileListReqAck(vno As String, vehicleColor As EnumCarColor, result As EnumGBVideoRealVideoReqResult, subDataType As GBUpPlatformSubDataType, itemList As List(Of ClassGBVideoResourcesListFormatReq))
        Try
            Dim subindex As Integer
            Dim itemData() As Byte
            Dim itemBytes() As Byte
            Dim index As Integer
            ReDim itemData(-1)
            index = 0
            ReDim itemBytes(-1)
            For Each it As ClassGBVideoResourcesListFormatReq In itemList
                '			资源列表	L*32	数据体	项数=N* 32
                '			N=转发实时音视频时，对资源列	N<= 200	数据体	参考表 31 音视频资源列表
                itemBytes = it.ToBytesUtc
                ' Each pass appends the item's bytes at the current end, so the items keep list
                ' order.
                index = itemData.Length
                Array.Resize(itemData, itemData.Length + itemBytes.Length)
                Array.Copy(itemBytes, 0, itemData, index, itemBytes.Length)
            Next
            index = 0
            itemBytes = New Byte() {}
            '构造数据体  21 + 1 + 2 + 4 + 1 + 4 + L*32
            Dim b(21 + 1 + 2 + 4 + 1 + 4 + itemData.Length - 1) As Byte
            itemBytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            b(index) = vehicleColor
            index += 1
            itemBytes = ModulePacket.ConvertShortToArray(CInt(subDataType))
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            ' Four count bytes plus one result byte plus the item bytes, which is everything after
            ' the length field.
            subindex = 4 + 1 + itemData.Length
            itemBytes = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            b(index) = result
            index += 1
            subindex = itemList.Count
            itemBytes = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length

            Array.Copy(itemData, 0, b, index, itemData.Length)
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Search_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpRealvideoFileListReqAck")
        End Try
    End Sub
    ''' <summary>
    ''' Uploads a resource list unprompted. The frame is 32 fixed bytes (the prefix with a fixed
    ''' sub-type, a length of 4 plus the data, and a 4-byte count) plus the joined items, sent on
    ''' the main link.
    ''' </summary>
    Public Sub BatchSendUpFileListMsg(vno As String, vehicleColor As EnumCarColor, itemList As List(Of ClassGBVideoResourcesListFormatRet))
        Try
            Dim subindex As Integer
            Dim itemData() As Byte
            Dim itemBytes() As Byte
            Dim index As Integer
            ReDim itemData(-1)
            ReDim itemBytes(-1)
            index = 0
            For Each it As ClassGBVideoResourcesListFormatRet In itemList
                '			资源列表	L*32	数据体	项数=N* 32
                '			N=转发实时音视频时，对资源列	N<= 200	数据体	参考表 31 音视频资源列表
                itemBytes = it.ToBytesUtc
                index = itemData.Length
                Array.Resize(itemData, itemData.Length + itemBytes.Length)
                Array.Copy(itemBytes, 0, itemData, index, itemBytes.Length)
            Next
            index = 0
            ReDim itemBytes(-1)
            '构造数据体  21 + 1 + 2 + 4 + 4 + L*32
            Dim b(1 + 20 + 1 + 2 + 4 + 4 + itemData.Length - 1) As Byte
            itemBytes = ModulePacket.ConvertStringToArray(vno, 21)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            b(index) = vehicleColor
            index += 1
            ' The sub-type is a fixed number here, not a parameter as in the other video senders.
            itemBytes = ModulePacket.ConvertShortToArray(6401)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            ' Four count bytes plus the item bytes. Unlike the request ack there is no result
            ' byte.
            subindex = 4 + itemData.Length
            itemBytes = ModulePacket.ConvertInt32ToArray(subindex)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            itemBytes = ModulePacket.ConvertInt32ToArray(itemList.Count)
            Array.Copy(itemBytes, 0, b, index, itemBytes.Length)
            index += itemBytes.Length
            Array.Copy(itemData, 0, b, index, itemData.Length)
            index += itemData.Length
            Me.BatchSendMsg(GBUpPlatFormDataType.Up_Search_Msg_video, b, Me.mainLinkTITCP, SendUpSerialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendUpFileListMsg")
        End Try
    End Sub
End Class
End Namespace
