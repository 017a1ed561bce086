Imports WindowsControlLibrary.Windows.System

Namespace GBPlatform
''' <summary>
''' Protocol manager for one platform endpoint. Receive path: raw bytes go to BatchRecData, are
''' framed by gbPacketManager, checked and split into header and body in
''' gbPacketManager_RecEntireData, then dispatched by message ID in
''' ClassGBTerminalMsgManager_RecEntirePacket, which raises public events. Send path: bodies go
''' through BatchSendMsg, which splits them into 1000-byte blocks, and BatchSendSubMsg /
''' BatchSendSubMsgMc, which frame, checksum and escape each block. Commands that need an ack are
''' registered in crcList and the send cache; incoming acks remove them there and release the next
''' cached command.
''' </summary>
Public Class ClassGBTerminalMsgManager
    ''' <summary>
    ''' Backing field for sendCacheManager. The constructor creates it with "cmdmem", so every send
    ''' path and both BatchCacheCommand overloads share one cache instance until the property setter
    ''' replaces it.
    ''' </summary>
    Private sendCacheManagerValue As ClassGBsendCacheManager


    ''' <summary>
    ''' Shared send cache used by BatchSendSubMsg, BatchSendSubMsgMc and both BatchCacheCommand
    ''' overloads. Replacing it through the setter means entries queued in the old instance are no
    ''' longer reachable by those methods, so pending paced commands would never be released.
    ''' </summary>
    Property sendCacheManager() As ClassGBsendCacheManager
        Get
            Return sendCacheManagerValue
        End Get
        Set(ByVal value As ClassGBsendCacheManager)
            sendCacheManagerValue = value
        End Set
    End Property
    ''' <summary>
    ''' Passes the cache count through; the String return relies on implicit conversion of whatever
    ''' GetCount yields, so callers that need a number must convert it back.
    ''' </summary>
    Public Function getSendCacheCount() As String
        Return sendCacheManager.GetCount()
    End Function
    ''' <summary>
    ''' Returns the cache's own text listing of queued commands, for display or logging by the
    ''' caller.
    ''' </summary>
    Public Function GetSendCacheDetails() As String
        Return sendCacheManager.GetCmdsList()
    End Function
    ''' <summary>
    ''' CmdQuestionDownload appends each sent question here. CmdGetQuestionAnswer searches it by ack
    ''' serial and answer ID and removes matched answers from the owning question. The question
    ''' entries themselves are never removed by any method in this class.
    ''' </summary>
    Private questionDownloadList As New List(Of ClassGBQuestionDownload)
    ''' <summary>
    ''' Used only from the vehicle-control reply branch, where RemoveSendCmd drops the command whose
    ''' serial number the terminal echoes back.
    ''' </summary>
    Private vehicleControlManager As New ClassVehicleControlManager

    ''' <summary>
    ''' The flag only gates the extra "send ack"/"send noack" and broadcast-ack log entries.
    ''' Exception logging happens whether it is set or not.
    ''' </summary>
    Public Sub New(ByVal isLog As Boolean)
        Me.sendCacheManagerValue = New ClassGBsendCacheManager("cmdmem")
        Me.isWriteLog = isLog
    End Sub
    ''' <summary>
    ''' The 0x7E/0x7D pair equals the headFlag (126) and replaceFlag (125) fields used for every
    ''' outgoing frame. The other two pairs are declared, but no method here selects them.
    ''' </summary>
    Private Enum EnumNormalHeadFlag
        TerminalHeadFlag = &H7E '正常终端上传的起始头
        TerminalReplaceFlag = &H7D '终端转义替换码

        PlatFormHeadFlag = &H24 '平台主动的起始头
        PlatFormReplaceFlag = &H7C '平台主动的转义替换码

        ClientHeadFlag = &H23 '平台的客户端上传的起始头
        ClientReplaceFlag = &H22 '平台的客户端上传转义替换码
    End Enum
    ''' <summary>
    ''' Passed as headFlag to GetEscapeBasicPacket on every send. It opens and closes each frame,
    ''' and any byte with this value inside the frame is rewritten by Escap as replaceFlag followed
    ''' by 2.
    ''' </summary>
    Private headFlag As Byte = 126
    ''' <summary>
    ''' Escape lead byte for outgoing frames. A literal 125 inside a frame becomes 125 followed by
    ''' 1, so the receiver can tell it apart from an escaped head byte.
    ''' </summary>
    Private replaceFlag As Byte = 125
    ''' <summary>
    ''' Set once by the constructor and read by the send methods, the broadcast-confirmation branch
    ''' and the terminal register parser.
    ''' </summary>
    Private isWriteLog As Boolean = False

#Region "协议包解析"

    ''' <summary>
    ''' Private event raised and handled inside this class. gbPacketManager_RecEntireData raises it
    ''' after the checksum passes, and ClassGBTerminalMsgManager_RecEntirePacket receives it
    ''' synchronously, with the raw frame as the sender.
    ''' </summary>
    Private Event RecEntirePacket(ByVal sender As Object, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' Raised only when the trailing XOR byte does not match. It carries the checked bytes, the
    ''' connection and the original raw data, so the owner can log or drop the frame.
    ''' </summary>
    Event RecErrorPacket(ByVal sender As Object, ByVal recBytes() As Byte, ByVal itcp As TITCP, ByVal oriData As Byte())

    ''' <summary>
    ''' Assembles complete frames from the chunks fed in by BatchRecData and raises RecEntireData
    ''' once per frame. All parsing in this class starts from that event.
    ''' </summary>
    Private WithEvents gbPacketManager As New ClassGBTerminalPacketManager

    ''' <summary>
    ''' Shared serial-number and pending-ack store. Every send draws its serial from GetSerialNo,
    ''' TCP sends that need an ack are registered with Add, and replies remove entries by serial
    ''' number. The 10000 is passed straight to its constructor.
    ''' </summary>
    Private crcList As New ClassCrcSendByte(10000)

    ''' <summary>
    ''' Reports how many entries crcList holds, which shows how many sent commands are still waiting
    ''' for their ack.
    ''' </summary>
    Public Function GetCrcListCount() As Integer
        Return crcList.GetCrcListCount()
    End Function

    ''' <summary>
    ''' Assembles multimedia uploads. Its results come back through the four multiMediaManager_*
    ''' handlers at the end of the receive region.
    ''' </summary>
    Private WithEvents multiMediaManager As New ClassMultiMediaManager

    ''' <summary>
    ''' Copied from the latest BatchRecData call and read later by every position and multimedia
    ''' parse. It is shared state: the flag from the most recent call applies to every frame parsed
    ''' after it, whichever connection that frame came from.
    ''' </summary>
    Private _is24bitLoadOn As Boolean
    ''' <summary>
    ''' Entry point for received bytes. It stores the 24-bit flag before handing the data to the
    ''' packet manager, because the handlers that packet manager triggers read _is24bitLoadOn during
    ''' the call.
    ''' </summary>
    Public Sub BatchRecData(ByVal recBytes() As Byte, ByVal itcp As TITCP, ByVal other As Object, ByVal trackManager As ClassTrackTidManager, ByVal is24bitLoadOn As Boolean)
        Me._is24bitLoadOn = is24bitLoadOn
        gbPacketManager.BatchRecDataPara(recBytes, itcp, other, trackManager)
    End Sub
    ''' <summary>
    ''' Handles one complete frame that arrives without its delimiters. It validates the trailing
    ''' XOR byte and decodes the header: 2-byte message ID, 2-byte attribute, 6-byte BCD SIM number,
    ''' 2-byte serial, plus 4 bytes of sub-packet data when split. It then cuts out the body, raises
    ''' RecEntirePacket, and finally records the raw data with the track manager.
    ''' </summary>
    Private Sub gbPacketManager_RecEntireData(ByVal sender As Object, ByVal recBytes() As Byte, ByVal itcp As TITCP, ByVal trackManager As ClassTrackTidManager, ByVal oriData As Byte()) Handles gbPacketManager.RecEntireData
        Try
            '检查校验码是否正确
            Dim checkSum As Byte = recBytes(0)
            ' XOR of every byte except the last one. Example: for frame 01 02 03 00 the running
            ' value is 01^02^03 = 00, which equals the last byte, so the frame is accepted.
            For i As Integer = 1 To recBytes.Length - 2
                checkSum = checkSum Xor recBytes(i)
            Next
            If checkSum = recBytes(recBytes.Length - 1) Then
                Dim startPos As Integer = 0
                ' The message ID is kept as the raw 16-bit value and only cast to EnumGBMsgDefine
                ' when stored. IDs with no enum member still reach the dispatch, where no Case
                ' matches them.
                Dim oriMsgID As UInt16 = GetWordFromByte(recBytes, startPos)
                startPos += 2

                Dim msgAttribute As UInt16 = GetWordFromByte(recBytes, startPos)
                startPos += 2

                Dim simCardByte(5) As Byte
                Array.Copy(recBytes, startPos, simCardByte, 0, simCardByte.Length)
                Dim SimCard As String = GetBCDStr(simCardByte)       '终端上传的SIMCard
                startPos += 6

                ' The 2-byte serial is widened into a UInt32 local before it goes into
                ' mc.SerialNo, which the reply methods later echo back to the terminal.
                Dim serialNo As UInt32 = GetWordFromByte(recBytes, startPos) '流水号
                startPos += 2


                ' Attribute bits: bit 13 is the split flag, bits 10–12 are the encryption field,
                ' and bits 0–9 are the body length (0–1023). Example: attribute 0x2005 gives split
                ' = 1, encryption = 0 and length = 5.
                Dim isPacketSplit As EnumGBIsPacketSplit = msgAttribute >> 13 And 1 '分包
                Dim isEncrypt As EnumGBIsEncrypt = msgAttribute >> 10 And 7 '加密
                Dim msgLength As UInt16 = msgAttribute And 1023 '消息长度

                Dim mc As New ClassGBMsgContent
                With mc
                    .TITCP = itcp
                    .EnCrypt = isEncrypt
                    .IsSplit = isPacketSplit
                    .MsgID = CType(oriMsgID, EnumGBMsgDefine)
                    .MsgLen = msgLength
                    .SerialNo = serialNo
                    .SimCard = SimCard
                End With

                ' Split frames carry two extra words after the serial: the total sub-packet count,
                ' then this sub-packet's index. startPos therefore moves from 12 to 16 before the
                ' body starts.
                If isPacketSplit = EnumGBIsPacketSplit.长消息需分包 Then
                    Dim subPacketTotal As UInt16 = GetWordFromByte(recBytes, startPos)
                    startPos += 2

                    Dim subPacketSerialNo As UInt16 = GetWordFromByte(recBytes, startPos)
                    startPos += 2

                    With mc
                        .SubPacketSerialNo = subPacketSerialNo
                        .SubPacketTotal = subPacketTotal
                    End With

                End If

                ' The body is everything between the header and the checksum byte. Example with a
                ' 12-byte header: a 15-byte frame gives a 2-byte body. A 13- or 14-byte frame
                ' fails the Length > 14 test, so Msgbody is left unset.
                If recBytes.Length > startPos + 2 Then
                    Dim msgbody(recBytes.Length - startPos - 1 - 1) As Byte
                    Array.Copy(recBytes, startPos, msgbody, 0, msgbody.Length)
                    mc.Msgbody = msgbody
                End If

                ' The raw frame is passed as the sender so the dispatch handler can cast it back
                ' to Byte() for its logs and position events.
                RaiseEvent RecEntirePacket(oriData, mc)
                ' Runs only after the dispatch returns, so tracking still sees the frame when a
                ' dispatch branch has logged an exception.
                trackManager.BatchTrack(mc.SimCard, oriData) '追踪信息
            Else
                ' Frames that fail the checksum never reach the dispatch. The owner decides what
                ' to do with them through this event.
                RaiseEvent RecErrorPacket(Me, recBytes, itcp, oriData)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "gbPacketManager_RecEntireData" & System.BitConverter.ToString(sender) & " " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' GB测试时，用来生成一个定位包
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GeneratePos(ByVal simCard As String, ByVal lng As Double, ByVal lat As Double) As Array
        Dim angleSeed As Double
        Try


            ' Builds a test position record. The angle is angleSeed times 100, the time is the
            ' current clock as BCD, speed is fixed at 20, and lat/lng are truncated by Int (e.g.
            ' 113.9 becomes 113). The status flags are a fixed set.
            Dim bpi As New ClassGBBasicPositionInfo
            With bpi
                Randomize(angleSeed)
                .AlertFlag.FromInt(0)
                .Angle = angleSeed * 100
                .DateBCD = GetBCDStr(ConvertDateToBcd(Now))
                .Elevation = 0
                .Lat = Int(lat)
                .Lng = Int(lng)
                .SimCard = simCard
                .Speed = 20

                Dim ps As New ClassGBPositionStatus
                With ps
                    .ACC状态 = EnumGBACCStatus.开
                    .车门锁状态 = EnumGBDoorLockStatus.车门解锁
                    .电路状态 = EnumGBDianLuStatus.车辆电路正常
                    .定位状态 = EnumGBPosStatus.已定位
                    .经纬度加密状态 = EnumGBJingWeiEncryptStatus.经纬度未加密
                    .经向 = EnumGBJingDuStatus.东经
                    .纬向 = EnumGBWeiduStatus.北纬
                    .油路状态 = EnumGBYouLuStatus.车辆油路断开
                    .运营状态 = EnumGBYunYingStatus.运营状态
                End With
                .Status = ps
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GeneratePos")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sends a body to a terminal identified by SIM number, over the given TCP connection or UDP
    ''' endpoint. The body is cut into blockSize (1000-byte) sub-packets, each framed by
    ''' BatchSendSubMsg. Examples: 2500 bytes gives 3 sub-packets of 1000, 1000 and 500; 2000 bytes
    ''' gives 2 of 1000; 0 bytes gives one empty sub-packet.
    ''' </summary>
    Public Sub BatchSendMsg(ByVal msgId As EnumGBMsgDefine, ByVal simCard As String, ByVal msgBody() As Byte, _
                            ByVal itcp As TITCP, ByVal isNeedACK As EnumGBIsNeedAck, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Dim serialNo As UInt16 = 0 '0表示使用crclist来自行安排流水号，否则自己控制流水号
        Try
            ' The split flag is set only when the body exceeds one block. A body of exactly 1000
            ' bytes therefore goes out as a single unsplit packet.
            Dim isPacketSplit As EnumGBIsPacketSplit = EnumGBIsPacketSplit.短消息不需分包
            Dim oriLen As Integer = msgBody.Length
            If oriLen > blockSize Then isPacketSplit = EnumGBIsPacketSplit.长消息需分包

            ' Integer division counts the full blocks. One more is added for a remainder, or for
            ' an empty body, so there is always at least one sub-packet.
            Dim oriSubPacketTotal As UInt16 = oriLen \ blockSize

            If oriSubPacketTotal = 0 Or oriLen Mod blockSize <> 0 Then
                oriSubPacketTotal = oriSubPacketTotal + 1
            End If
            Dim i As Integer = 1
            While i <= oriSubPacketTotal
                ' Every sub-packet except the last takes a full block; the last takes the
                ' remaining oriLen - (i-1)*blockSize bytes. With oriLen 2000 and i = 2, the test
                ' 2000 < 2000 is false, so the else branch copies the final 1000 bytes.
                If (i * blockSize) < oriLen Then
                    Dim tmpMsg(blockSize - 1) As Byte
                    Array.Copy(msgBody, (i - 1) * blockSize, tmpMsg, 0, tmpMsg.Length)
                    BatchSendSubMsg(itcp, tmpMsg, simCard, isPacketSplit, msgId, oriSubPacketTotal, isNeedACK, serialNo, i, udpServer, ip, port)
                Else
                    ' For an empty body this declares tmpMsg(-1), a zero-length array. The copy
                    ' below is skipped, but an empty sub-packet is still framed and sent.
                    Dim tmpMsg(oriLen - (i - 1) * blockSize - 1) As Byte

                    If oriLen <> 0 Then Array.Copy(msgBody, (i - 1) * blockSize, tmpMsg, 0, tmpMsg.Length)
                    BatchSendSubMsg(itcp, tmpMsg, simCard, isPacketSplit, msgId, oriSubPacketTotal, isNeedACK, serialNo, i, udpServer, ip, port)
                End If
                i += 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchMsgForArray2")
        End Try
    End Sub
    ''' <summary>
    ''' Frames a position-report body into a complete escaped packet, unsplit and unencrypted. It
    ''' uses the caller's serial number instead of drawing one from crcList. The packet is returned,
    ''' not sent; Nothing comes back if framing throws.
    ''' </summary>
    Public Function GenerateBasicPosition(ByVal basicPosition() As Byte, ByVal simCard As String, ByVal serialNo As UInt16) As Byte()
        Try

            Dim tmpPacketHeader() As Byte = BatchMsgHeadCombin(EnumGBMsgDefine.位置信息汇报, EnumGBIsPacketSplit.短消息不需分包, EnumGBIsEncrypt.无加密, simCard, serialNo, basicPosition.Length, 0, 0)
            ' Same framing as the send paths: flag, escaped header+body+checksum, flag.
            Dim sendBytes() As Byte = GetEscapeBasicPacket(tmpPacketHeader, basicPosition, headFlag, replaceFlag)
            Return sendBytes
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GenerateBasicPosition")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Frames and dispatches one sub-packet. Need-ack packets always go into the send cache first.
    ''' Route-setting packets (设置路线) are then paced: only sub-packet 1 leaves now, and later ones
    ''' are released by BatchCacheCommand as acks arrive. Other need-ack packets go to crcList for
    ''' TCP, or straight out over UDP. No-ack packets are sent immediately.
    ''' </summary>
    Public Sub BatchSendSubMsg(ByVal itcp As TITCP, ByVal tmpMsg() As Byte, ByVal simCard As String, ByVal isPacketSplit As EnumGBIsPacketSplit, ByVal msgId As EnumGBMsgDefine, ByVal subMsgTotal As UInt16, ByVal isNeedACK As EnumGBIsNeedAck, ByRef serialNo As UInt16, ByVal i As Integer, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim tmpPacketHeader(0) As Byte
            Array.Resize(tmpPacketHeader, 0)
            Dim sendBytes(0) As Byte
            Array.Resize(sendBytes, 0)
            ' serialNo is ByRef, so the serial drawn here is written back into the caller's
            ' variable. BatchSendMsg passes that same variable to the next sub-packet, which draws
            ' a fresh serial of its own anyway.
            serialNo = crcList.GetSerialNo(tmpMsg, itcp)
            ' subMsgTotal and the index i go to the header builder for every sub-packet, including
            ' unsplit ones where the split flag is clear.
            tmpPacketHeader = BatchMsgHeadCombin(msgId, isPacketSplit, EnumGBIsEncrypt.无加密, simCard, serialNo, tmpMsg.Length, subMsgTotal, i)
            ' Produces headFlag + escaped(header + body + checksum) + headFlag, using the class's
            ' 126/125 flags.
            sendBytes = GetEscapeBasicPacket(tmpPacketHeader, tmpMsg, headFlag, replaceFlag)
            If isNeedACK = EnumGBIsNeedAck.需要确认 Then
                ' The cache entry is keyed by SIM and serial. BatchCacheCommand(mc, na) removes it
                ' when a general ack with that serial comes back, and GetHeadCache hands out the
                ' oldest remaining entry for that SIM.
                sendCacheManager.add(simCard, sendBytes, serialNo, msgId)
                If msgId <> EnumGBMsgDefine.设置路线 Then
                    If Not itcp Is Nothing Then
                        ' For TCP the packet is handed to crcList with its serial and message ID
                        ' instead of being written to the socket here. UDP has no such
                        ' registration and is sent immediately.
                        crcList.Add(sendBytes, itcp, msgId, serialNo)
                    ElseIf Not udpServer Is Nothing Then
                        udpServer.Send(sendBytes, ip, port)
                    End If
                Else
                    ' Only route sub-packet 1 is written now. Every route sub-packet, including
                    ' the first, was already put in the cache above, and the log entry below
                    ' records each addition with its index.
                    If i = 1 Then
                        My.Application.Log.WriteEntry(String.Format("发送第一包：simcard:{0},msgID:{1},sendPacket:{2},index:{3}", simCard, msgId, System.BitConverter.ToString(sendBytes), i))
                        If Not itcp Is Nothing Then
                            itcp.Send(sendBytes)
                        ElseIf Not udpServer Is Nothing Then
                            udpServer.Send(sendBytes, ip, port)
                        End If
                    End If

                    My.Application.Log.WriteEntry(String.Format("向Cache中添加：simCard{0}, sendPacket{1}, serialNo{2}, msgId{3},index:{4}", simCard, System.BitConverter.ToString(sendBytes), serialNo, msgId, i))

                End If
                If isWriteLog Then
                    My.Application.Log.WriteEntry("send ack:" & System.BitConverter.ToString(sendBytes))
                End If
            Else
                ' No-ack path: TCP wins when both a connection and a UDP server are given. With
                ' neither, nothing is sent and nothing is logged.
                If Not itcp Is Nothing Then
                    itcp.Send(sendBytes)
                ElseIf Not udpServer Is Nothing Then
                    udpServer.Send(sendBytes, ip, port)
                End If
                If isWriteLog Then
                    My.Application.Log.WriteEntry("send noack:" & System.BitConverter.ToString(sendBytes))
                End If
            End If
        Catch ex As Exception
            ' The logging has its own Try because formatting the parameters, e.g.
            ' BitConverter.ToString on a Nothing tmpMsg, can throw again inside the handler.
            Try
                Dim s As String = String.Format("tmpMsg:{0}, simCard:{1}, isPacketSplit:{2}, msgId:{3}, subMsgTotal:{4}, isNeedACK:{5}, serialNo:{6}, i:{7}, ip:{8}, port:{9}", System.BitConverter.ToString(tmpMsg), simCard, isPacketSplit, msgId, subMsgTotal, isNeedACK, serialNo, i, ip, port)
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendSubMsg:" & ex.StackTrace & "  --s:" & s)
            Catch ex1 As Exception
                My.Application.Log.WriteException(ex1, TraceEventType.Critical, "BatchSendSubMsg:")
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Same splitting as the SIM/endpoint overload, but the destination comes from a received
    ''' message: mc.TITCP for TCP, otherwise the UdpClientStateObject held in mc.Tag. It serves
    ''' replies and commands to a terminal that has already sent data.
    ''' </summary>
    Public Sub BatchSendMsg(ByVal msgId As EnumGBMsgDefine, ByVal msgBody() As Byte, ByVal mc As ClassGBMsgContent, ByVal isNeedACK As EnumGBIsNeedAck)
        Dim serialNo As UInt16 = 0 '0表示使用crclist来自行安排流水号，否则自己控制流水号
        Try
            Dim isPacketSplit As EnumGBIsPacketSplit = EnumGBIsPacketSplit.短消息不需分包
            Dim oriLen As Integer = msgBody.Length
            If oriLen > blockSize Then isPacketSplit = EnumGBIsPacketSplit.长消息需分包

            Dim oriSubPacketTotal As UInt16 = oriLen \ blockSize

            ' Same count rule as the other overload, with the division written out again.
            ' Zero-length bodies still produce one sub-packet.
            If oriLen \ blockSize = 0 Or oriLen Mod blockSize <> 0 Then
                oriSubPacketTotal = oriSubPacketTotal + 1
            End If
            Dim i As Integer = 1
            While i <= oriSubPacketTotal
                If (i * blockSize) < oriLen Then
                    Dim tmpMsg(blockSize - 1) As Byte
                    Array.Copy(msgBody, (i - 1) * blockSize, tmpMsg, 0, tmpMsg.Length)
                    BatchSendSubMsgMc(mc, tmpMsg, isPacketSplit, msgId, oriSubPacketTotal, isNeedACK, serialNo, i)
                Else
                    Dim tmpMsg(oriLen - (i - 1) * blockSize - 1) As Byte

                    If oriLen <> 0 Then Array.Copy(msgBody, (i - 1) * blockSize, tmpMsg, 0, tmpMsg.Length)
                    BatchSendSubMsgMc(mc, tmpMsg, isPacketSplit, msgId, oriSubPacketTotal, isNeedACK, serialNo, i)
                End If
                i += 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchMsgForArray2")
        End Try
    End Sub
    ''' <summary>
    ''' Frames one sub-packet for the mc-based overload. Unlike BatchSendSubMsg, only route-setting
    ''' packets are added to the send cache here. Other need-ack packets are registered in crcList
    ''' for TCP, or sent through the UDP state object in mc.Tag.
    ''' </summary>
    Private Sub BatchSendSubMsgMc(ByVal mc As ClassGBMsgContent, ByVal tmpMsg() As Byte, ByVal isPacketSplit As EnumGBIsPacketSplit, ByVal msgId As EnumGBMsgDefine, ByVal subMsgTotal As UInt16, ByVal isNeedACK As EnumGBIsNeedAck, ByRef serialNo As UInt16, ByVal i As Integer)
        Try
            Dim itcp As TITCP = mc.TITCP
            Dim simCard As String = mc.SimCard
            Dim tmpPacketHeader(0) As Byte
            Dim sendBytes(0) As Byte
            Array.Resize(tmpPacketHeader, 0)
            Array.Resize(sendBytes, 0)
            ' Each sub-packet draws its own serial from crcList, keyed with its body and
            ' connection.
            serialNo = crcList.GetSerialNo(tmpMsg, itcp)
            tmpPacketHeader = BatchMsgHeadCombin(msgId, isPacketSplit, EnumGBIsEncrypt.无加密, simCard, serialNo, tmpMsg.Length, subMsgTotal, i)

            sendBytes = GetEscapeBasicPacket(tmpPacketHeader, tmpMsg, headFlag, replaceFlag)
            If isNeedACK = EnumGBIsNeedAck.需要确认 Then
                If msgId <> EnumGBMsgDefine.设置路线 Then
                    If Not itcp Is Nothing Then
                        crcList.Add(sendBytes, itcp, msgId, serialNo)
                    Else
                        ' mc.Tag is cast to UdpClientStateObject. If Tag is Nothing nothing is
                        ' sent; if it holds another type the cast throws and the catch below logs
                        ' it.
                        Dim udp As UdpClientStateObject = mc.Tag
                        If udp IsNot Nothing Then
                            udp.Send(sendBytes)
                        End If
                    End If
                Else
                    ' Route packets are cached before the first one is written, so an ack that
                    ' comes back quickly still finds its cache entry.
                    sendCacheManager.add(simCard, sendBytes, serialNo, msgId)
                    ' As in BatchSendSubMsg, only sub-packet 1 is written now; the rest wait in
                    ' the cache for BatchCacheCommand.
                    If i = 1 Then
                        My.Application.Log.WriteEntry(String.Format("发送第一包：simcard:{0},msgID:{1},sendPacket:{2},index:{3}", simCard, msgId, System.BitConverter.ToString(sendBytes), i))
                        If Not itcp Is Nothing Then
                            itcp.Send(sendBytes)
                        Else
                            Dim udp As UdpClientStateObject = mc.Tag
                            If udp IsNot Nothing Then
                                udp.Send(sendBytes)
                            End If
                        End If
                    End If
                    My.Application.Log.WriteEntry(String.Format("向Cache中添加：simCard{0}, sendPacket{1}, serialNo{2}, msgId{3},index:{4}", simCard, System.BitConverter.ToString(sendBytes), serialNo, msgId, i))
                End If
                If isWriteLog Then My.Application.Log.WriteEntry("tcp send need ack:" & System.BitConverter.ToString(sendBytes))
            Else
                ' No-ack replies go to the connection the message came from, TCP first, then the
                ' UDP state object.
                If Not itcp Is Nothing Then
                    itcp.Send(sendBytes)
                Else
                    Dim udp As UdpClientStateObject = mc.Tag
                    If udp IsNot Nothing Then
                        udp.Send(sendBytes)
                    End If
                End If
                If isWriteLog Then My.Application.Log.WriteEntry("tcp send need no ack:" & System.BitConverter.ToString(sendBytes))
            End If
        Catch ex As Exception
            Try
                ' The SIM card slot of this log entry is filled with an empty string rather than
                ' mc.SimCard.
                Dim s As String = String.Format("tmpMsg:{0}, simCard:{1}, isPacketSplit:{2}, msgId:{3}, subMsgTotal:{4}, isNeedACK:{5}, serialNo:{6}, i:{7}", System.BitConverter.ToString(tmpMsg), "", isPacketSplit, msgId, subMsgTotal, isNeedACK, serialNo, i)
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendSubMsgMc:" & ex.StackTrace & "  --s:" & s)
            Catch ex1 As Exception
                My.Application.Log.WriteException(ex1, TraceEventType.Critical, "BatchSendSubMsgMc:")
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' 发送服务器时间给终端
    ''' </summary>
    ''' <param name="mc"></param>
    ''' <param name="terminalCmdID"></param>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Sub SendCorrectDateToTerminal(ByVal mc As ClassGBMsgContent, ByVal terminalSerialNo As UInt16, ByVal terminalCmdID As EnumGBMsgDefine, ByVal result As EnumACKResult)
        Try
            ' The reply body is the server's current time in BCD, sent to mc's connection without
            ' asking for an ack.
            Dim dateBcd() As Byte = ConvertDateToBcd(Now())
            BatchSendMsg(EnumGBMsgDefine.校时应答, dateBcd, mc, EnumGBIsNeedAck.不用确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendCorrectDateToTerminal")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the 5-byte platform general reply: the terminal's serial (high byte first), the
    ''' message ID being answered (high byte first), then the result code. Example: serial 0x1234,
    ''' ID 0x0ABC and result 0 give 12 34 0A BC 00. It is sent to mc's connection with no ack
    ''' needed.
    ''' </summary>
    Public Sub SendNormalACKToTerminal(ByVal mc As ClassGBMsgContent, ByVal terminalSerialNo As UInt16, ByVal terminalCmdID As EnumGBMsgDefine, ByVal result As EnumACKResult)
        Try
            Dim msgbody(4) As Byte
            Dim startPos As Integer = 0
            msgbody(startPos) = terminalSerialNo >> 8 And &HFF
            startPos += 1
            msgbody(startPos) = terminalSerialNo And &HFF
            startPos += 1
            msgbody(startPos) = terminalCmdID >> 8 And &HFF
            startPos += 1
            msgbody(startPos) = terminalCmdID And &HFF
            startPos += 1

            ' The enum value is stored as one byte, so only result codes 0–255 fit.
            msgbody(startPos) = result

            ' The reply draws its own serial from crcList like any other send; only the body
            ' echoes the terminal's serial.
            BatchSendMsg(EnumGBMsgDefine.平台通用应答, msgbody, mc, EnumGBIsNeedAck.不用确认)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendNormalACKToTerminal")
        End Try

    End Sub
#End Region


#Region "4个头和流水号"
    ''' <summary>
    '''  消息体（用来放多媒体的数据，其余的不需要，直接在包定义中描述了）
    ''' </summary>  
    ''' <remarks></remarks>
    Private blockSize As UInt16 = 1000
#End Region


#Region "转义处理"
    ''' <summary>
    ''' Concatenates header and body, appends the checksum from GetXorCrcBasic, escapes the result,
    ''' and wraps it in one headFlag at each end. Example: header+body 01 7E with checksum byte cc
    ''' becomes 01 7E cc, then 01 7D 02 cc, then 7E 01 7D 02 cc 7E. Returns Nothing if anything
    ''' throws.
    ''' </summary>
    Private Function GetEscapeBasicPacket(ByVal packetHeader() As Byte, ByVal packetBody() As Byte, ByVal headFlag As Byte, ByVal replaceFlag As Byte) As Array
        Try
            Dim basePacket(packetHeader.Length + packetBody.Length - 1) As Byte

            Dim startPos As Integer = 0
            Array.Copy(packetHeader, 0, basePacket, startPos, packetHeader.Length)
            startPos += packetHeader.Length

            Array.Copy(packetBody, 0, basePacket, startPos, packetBody.Length)
            startPos += packetBody.Length

            ' The checksum is computed before escaping, so it covers the unescaped header and body
            ' bytes.
            Dim xorCrcCheck As Byte = GetXorCrcBasic(basePacket)

            ' Resize keeps the contents and adds one byte; startPos already points at that new
            ' last slot.
            Array.Resize(basePacket, basePacket.Length + 1)
            basePacket(startPos) = xorCrcCheck
            ' b is ByRef, so basePacket is replaced by the longer escaped array; its new length is
            ' read when sizing sendPacket.
            Escap(basePacket, 0, headFlag, replaceFlag)

            ' Two extra bytes for the leading and trailing headFlag.
            Dim sendPacket(basePacket.Length + 1 + 1 - 1) As Byte
            startPos = 0
            sendPacket(startPos) = headFlag
            startPos += 1

            Array.Copy(basePacket, 0, sendPacket, startPos, basePacket.Length)
            startPos += basePacket.Length

            sendPacket(startPos) = headFlag

            Return sendPacket
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEscapeBasicPacket")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Escapes in place by recursion. It finds the first head or replace flag at or after startPos
    ''' and replaces it with replaceFlag followed by 2 (for headFlag) or 1 (for replaceFlag),
    ''' growing the array by one byte. Then it continues after the inserted pair. Example with
    ''' 7E/7D: 30 7E 7D 31 becomes 30 7D 02 7D 31, then 30 7D 02 7D 01 31.
    ''' </summary>
    Public Sub Escap(ByRef b() As Byte, ByVal startPos As Integer, ByVal headFlag As Byte, ByVal replaceFlag As Byte)
        Try
            Dim e As Byte = 0
            ' Returns -1 when no flag remains, which is the only way the recursion stops.
            Dim pos As Integer = IsContainsFlag(b, e, startPos, headFlag, replaceFlag)
            If pos = -1 Then
                Return
            End If

            Dim c As Byte

            ' e is always one of the two flags once a position was found, so c is always set to 1
            ' or 2.
            Select Case e
                Case replaceFlag
                    c = 1
                Case headFlag
                    c = 2
            End Select


            ' New array one byte longer: the flag byte becomes two bytes.
            Dim sendPacket((b.Length - 1) + 1) As Byte
            Array.Copy(b, 0, sendPacket, 0, pos)
            sendPacket(pos) = replaceFlag
            sendPacket(pos + 1) = c

            ' Copies everything after the escaped byte, b.Length - pos - 1 bytes, shifted one slot
            ' to the right.
            Array.Copy(b, pos + 1, sendPacket, pos + 2, sendPacket.Length - pos - 2)
            b = sendPacket
            ' Restarting at pos + 2 skips the inserted replaceFlag; scanning it again would escape
            ' it endlessly. Each flag byte costs one full array copy and one recursion level.
            Escap(b, pos + 2, headFlag, replaceFlag)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Escap")
        End Try
    End Sub
    ''' <summary>
    ''' Linear scan from startPos. It returns the index of the first byte equal to either flag and
    ''' sets f to the flag found, or -1 when none is left.
    ''' </summary>
    Private Function IsContainsFlag(ByVal b() As Byte, ByRef f As Byte, ByVal startPos As Integer, ByVal headFlag As Byte, ByVal replaceFlag As Byte) As Integer
        Try
            Dim pos As Integer = startPos
            While pos < b.Length
                If b(pos) = headFlag Then
                    f = headFlag
                    Return pos
                End If
                If b(pos) = replaceFlag Then
                    f = replaceFlag
                    Return pos
                End If
                pos += 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsContainsFlag")
        End Try
        Return -1
    End Function
#End Region


#Region "终端上传信息处理"

#Region "终端上传定义事件"

    ''' <summary>
    ''' 终端注册事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="cr"></param>
    ''' <remarks></remarks>
    Event recTerminalRegMsg(ByVal sender As Object, ByVal cr As ClassGBTerminalRegister, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' 终端鉴权事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Event recTerminalJianQuan(ByVal sender As Object, ByVal pass As String, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' 终端远程升级结果通知事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Event recTerminalUpdateResult(ByVal sender As Object, ByVal updateModule As EnumUpdateModule, ByVal updateResult As EnumACKResult)

    ''' <summary>
    ''' 终端定位基本信息事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recTerminalBasicPositionInfo(ByVal e As Object, ByVal GBBasicPositionInfo As ClassGBBasicPositionInfo _
                                       , ByVal mc As ClassGBMsgContent, ByVal isNeedAck As EnumGBIsNeedAck, ByVal isBatchUpload As Boolean, ByVal body() As Byte, ByVal oriData As Byte())
    ''' <summary>
    ''' Raised by BatchPosition for bodies whose length is not exactly 28. The sender is the byte
    ''' array passed down as recBytes.
    ''' </summary>
    Event recTerminalExtPositionInfo(ByVal e As Object, ByVal GBExtPositionInfo As ClassGBExtPositionInfo, _
                                     ByVal mc As ClassGBMsgContent, ByVal isNeedAck As EnumGBIsNeedAck, ByVal isBatchUpload As Boolean, ByVal body() As Byte)

    ''' <summary>
    ''' 终端心跳事件
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event recTerminalHeart(ByVal e As Object, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' 终端查询参数结果信息事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Event recTerminalQueryParaAck(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal result As String)
    ''' <summary>
    ''' 终端通用应答事件
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event recTerminalNormalAck(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal normalAck As ClassGBNormalAck)
    ''' <summary>
    ''' 终端文本信息Ack事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Event recVoiceAdvAck(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal resultAck As EnumACKResult, ByVal ackIndex As Byte, ByVal msgType As EnumAdvType)
    ''' <summary>
    ''' 终端上传多媒体事件信息事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recTerminalMultiMediaMsgUpload(ByVal o As Object, ByVal msgContent As String, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' 终端上传的多媒体包结束解析事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="mmd"></param>
    ''' <remarks></remarks>
    Event recTerminalMultiMediaEntirePacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData)
    ''' <summary>
    ''' 终端上传摄像头拍摄事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="mmd"></param>
    ''' <remarks></remarks>
    Event recTerminalPhotoPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaBasic, ByVal mc As ClassGBMsgContent, ByVal gpsData As ClassGBBasicPositionInfo, ByVal p4 As ClassGBMultiMediaData)
    ''' <summary>
    ''' 终端身份信息事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Event recDriverInfo(ByVal o As Object, ByVal driverWorkState As EnumDriverWorkState, ByVal icCardReadStatus As EnumDriverCardReadStatus, ByVal driverInfo As ClassDriver, ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' 上传电子运单事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="fp"></param>
    ''' <remarks></remarks>
    Event recYunDanData(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal yunDanData() As Byte)
    ''' <summary>
    ''' 出租车某次完整信息上传事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Event recTaxiRunningInfoUpload(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal data() As Byte, ByVal tri As ClassTaxiRunningInfo)
    ''' <summary>
    ''' 压缩数据上报事件
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Event recZipDataUpload(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal zipData() As Byte, ByVal zipString As String)
    ''' <summary>
    ''' 数据上行透传事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recDataTransmitUpload(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal type As EnumGBDataTransType, ByVal data() As Byte)

    ''' <summary>
    ''' 终端上传音视频属性事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recAVProperty(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal avProperty As StruGBAVProperty, ByVal isSuccess As Boolean)

    ''' <summary>
    ''' 终端上传音视频资源列表事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recAVResourceList(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal resourceList As List(Of ClassGBVideoResourcesListFormatRet))

    ''' <summary>
    ''' 终端上传乘客流量事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recPassengerCount(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal startTime As Date, ByVal endTime As Date, ByVal onCarPersonCount As Int16, ByVal offCarPersonCount As Int16)

    ''' <summary>
    ''' 文件上传完成通知
    ''' </summary>
    ''' <remarks></remarks>
    Event recFileUploadFinish(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal ackSerialNo As UInt16, ByVal akcResult As EnumACKResult)

    ''' <summary>
    ''' 文本信息上传事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recTxtMsgUpload(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal type As EnumGBTextMsgFlag, ByVal recTxt As String)
    ''' <summary>
    ''' 对讲协议上传事件
    ''' </summary>
    ''' <remarks></remarks>
    Event recVoiceUpload(ByVal o As Object, ByVal mc As ClassGBMsgContent, ByVal subCmd As EnumVoiceSubCmd, ByVal result As String)

#End Region

#Region "批量处理命令缓存"
    ''' <summary>
    ''' 批量发送cache中的命令直到某条命令需要处理ack
    ''' </summary>
    ''' <param name="mc"></param>
    ''' <remarks></remarks>
    Public Sub BatchCacheCommand(ByVal mc As ClassGBMsgContent)
        Try
            ' Looks up the oldest cached command for this SIM and resends it over mc.TITCP without
            ' removing it. Position and batch reports call this, so an online terminal receives
            ' its pending command. A Nothing TITCP makes Send throw, and the catch logs it.
            Dim sc As ClassGBSendCacheBase = sendCacheManager.GetHeadCache(mc.SimCard)
            If sc Is Nothing = False Then
                ' Cache replays use TCP only; commands cached for UDP terminals are not resent by
                ' this method.
                mc.TITCP.Send(sc.SendBytes)
            Else
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "终端命令缓存发送")
        End Try
    End Sub
    ''' <summary>
    ''' 收到的命令确认
    ''' </summary>
    ''' <param name="mc"></param>
    ''' <param name="na"></param>
    ''' <remarks></remarks>
    Public Sub BatchCacheCommand(ByVal mc As ClassGBMsgContent, ByVal na As ClassGBNormalAck)
        Try
            ' Ack handling order: clear the serial in crcList, drop the matching cache entry for
            ' this SIM and serial, then send the next cached command. Removal comes first so the
            ' acknowledged command is gone before the next head is picked.
            crcList.Remove(na.SerialNo)

            ' Lookup and removal are keyed by SIM and the serial the terminal echoed. Acks for
            ' serials that are not in the cache skip the removal but still trigger the next send.
            Dim sc As ClassGBSendCacheBase = sendCacheManager.GetBySimCardSerialNo(mc.SimCard, na.SerialNo)
            If sc Is Nothing = False Then
                sendCacheManager.Remove(mc.SimCard, na.SerialNo)
            Else
            End If

            ' Cached route sub-packets after the first are sent from here, one per incoming ack,
            ' over mc.TITCP only.
            Dim sc1 As ClassGBSendCacheBase = sendCacheManager.GetHeadCache(mc.SimCard)
            If sc1 Is Nothing = False Then
                mc.TITCP.Send(sc1.SendBytes)
            Else
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "终端通用应答_处理")
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Central dispatch for one decoded message. It switches on MsgID, parses each known upload
    ''' body and raises the matching public event. For replies it also clears the pending command
    ''' and sends the next cached one. Many IDs, mostly platform-to-terminal commands, have empty
    ''' cases and are ignored. An exception in any branch is logged with the raw frame and ends
    ''' processing of that message.
    ''' </summary>
    Private Sub ClassGBTerminalMsgManager_RecEntirePacket(ByVal sender As Object, ByVal mc As ClassGBMsgContent) Handles Me.RecEntirePacket
        'sender是原始包   mc是拆包后的消息
        Try
            ' The sender here is always the raw frame, because gbPacketManager_RecEntireData
            ' raises RecEntirePacket with oriData.
            Dim oribytes() As Byte = CType(sender, Byte())

            Dim isWrite As Boolean
            ' isWrite is reused across branches to hold each parser's success flag.
            Select Case mc.MsgID
                Case EnumGBMsgDefine.查询终端参数

                Case EnumGBMsgDefine.查询终端参数应答
                    ' Parses the parameter list out of the reply, sorts it by parameter ID through
                    ' it, and joins each parameter's text form into one space-separated string for
                    ' the event.
                    Dim tpm As New ClassGBTerminalParameterManager
                    Dim terminalParameterList As List(Of ClassGBTerminalParameter) = tpm.QueryTerminalParameterACK(mc, crcList)
                    Dim result As String = String.Empty
                    terminalParameterList.Sort(AddressOf it)
                    For Each p As ClassGBTerminalParameter In terminalParameterList
                        result = result & " " & p.GetIDStr(p.ParameterID, p.ParameterValue, oribytes)
                    Next
                    RaiseEvent recTerminalQueryParaAck(sender, mc, result)


                    '查询终端参数g
                    Dim na As New ClassGBNormalAck
                    ' The same reply is also parsed as a general ack, so its serial clears crcList
                    ' and the send cache and the next cached command goes out.
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If
                Case EnumGBMsgDefine.车辆控制
                ' The vehicle-control reply starts with the 2-byte serial of the original command,
                ' followed by position data. The serial removes the command from
                ' vehicleControlManager, and the remainder becomes the new body.
                Case EnumGBMsgDefine.车辆控制应答

                    '确认时里面包含origin serialNo
                    Dim originSerialNo As UInt16 = GetShortFromByteArray(mc.Msgbody, 0)
                    Dim newMsgBody(mc.Msgbody.Length - 2 - 1) As Byte
                    Array.Copy(mc.Msgbody, 2, newMsgBody, 0, newMsgBody.Length)
                    vehicleControlManager.RemoveSendCmd(originSerialNo)
                    Dim na As New ClassGBNormalAck
                    ' The ack is parsed from the full body before Msgbody is replaced below.
                    ' Swapping these two steps would hand FromBytes the trimmed body instead.
                    isWrite = na.FromBytes(mc)
                    mc.Msgbody = newMsgBody

                    ' The position part is treated as one non-batch position that needs an ack,
                    ' with the raw frame as both recBytes and oriData.
                    BatchPositionNoAck(mc, oribytes, False, oribytes, EnumGBIsNeedAck.需要确认)

                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If
                Case EnumGBMsgDefine.存储多媒体数据检索

                Case EnumGBMsgDefine.存储多媒体数据检索应答

                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If
                Case EnumGBMsgDefine.存储多媒体数据上传

                Case EnumGBMsgDefine.电话回拨

                Case EnumGBMsgDefine.电子运单上报
                    Dim startPos As Integer = 0
                    ' Layout: a 4-byte length, then that many bytes of waybill data. The length is
                    ' checked against what remains: a 10-byte body allows up to 6. A length of 7,
                    ' or a negative one, throws; the outer catch logs it and no event is raised.
                    Dim yunDanPacketLen As Integer = GetInt32FromByteArray(mc.Msgbody, startPos)
                    startPos += 4
                    If yunDanPacketLen < 0 OrElse yunDanPacketLen > mc.Msgbody.Length - startPos Then
                        Throw New ArgumentOutOfRangeException("yunDanPacketLen")
                    End If
                    Dim yunDanData(yunDanPacketLen - 1) As Byte
                    Array.Copy(mc.Msgbody, startPos, yunDanData, 0, yunDanData.Length)

                    RaiseEvent recYunDanData(sender, mc, yunDanData)
                Case EnumGBMsgDefine.多媒体事件信息上传
                    ' Event-information uploads are only handed to the multimedia manager here.
                    ' Their general ack is sent later from multiMediaManager_recMsgPacket.
                    multiMediaManager.BatchMuitmediaDataUpload(mc.Msgbody, mc, _is24bitLoadOn)
                Case EnumGBMsgDefine.多媒体数据上传
                    multiMediaManager.BatchMuitmediaDataUpload(mc.Msgbody, mc, _is24bitLoadOn)
                    ' Data uploads are acknowledged with success right after being handed over,
                    ' whatever the multimedia manager made of them.
                    SendNormalACKToTerminal(mc, mc.SerialNo, EnumGBMsgDefine.多媒体数据上传, EnumACKResult.成功_确认)
                Case EnumGBMsgDefine.摄像头立即拍摄命令

                Case EnumGBMsgDefine.摄像头立即拍摄命令应答
                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If

                Case EnumGBMsgDefine.多媒体数据上传应答
                Case EnumGBMsgDefine.校时请求
                    ' The reply's body is built from the server clock by
                    ' SendCorrectDateToTerminal, not from the request.
                    SendCorrectDateToTerminal(mc, mc.SerialNo, EnumGBMsgDefine.校时应答, EnumACKResult.成功_确认)  '发送服务器时间过去

                Case EnumGBMsgDefine.驾驶员身份信息采集上报
                    Dim msg() As Byte = mc.Msgbody
                    Dim pos As Integer = 0
                    ' The first byte is the work-state type. The code then tries to read a 6-byte
                    ' BCD time at offset 1 to decide which layout follows. If that read succeeds,
                    ' the body is the sign-in/sign-out layout. If it fails, the same first byte is
                    ' reused as the driver-name length of the identity layout in the Else branch.
                    Dim driverWorkType As Byte = mc.Msgbody(pos)
                    pos += 1
                    Dim recordDate As DateTime = Now '其实需要结合车辆状态来决定是上班还是下班。但是由于服务端不知道车辆是在上班还是下班所以为了处理的方便就忽略了这个问题
                    If ConvertBcdHexToDateTry(mc.Msgbody, 6, pos, recordDate) Then
                        ' Type 1 is sign-in and carries a card-read status; type 2 is sign-out and
                        ' raises the event with an empty driver record. Any other type raises
                        ' nothing.
                        Select Case driverWorkType
                            Case 1
                                pos = pos + 6

                                Dim s As EnumDriverCardReadStatus = mc.Msgbody(pos)
                                pos += 1
                                ' After a successful read: name length + name, 20-byte certificate
                                ' number, authority length + authority, then a 4-byte BCD expiry
                                ' date. A failed read raises the event with the status and an
                                ' empty driver.
                                If s = EnumDriverCardReadStatus.IC卡读卡成功 Then
                                    Dim driverNameLen As Byte = msg(pos)

                                    pos += 1

                                    Dim d As New ClassDriver
                                    With d

                                        .DriverName = GetStringFromByteArray(msg, driverNameLen, pos)    ''这里面应该记错长度了(应该是8)，不过不影响就不改了
                                        pos += driverNameLen

                                        .DriverZhengShu = GetStringFromByteArray(msg, 20, pos)

                                        pos += 20

                                        Dim driverzhengShuOrg As Byte = msg(pos)
                                        pos += 1
                                        .zhengShuOrg = GetStringFromByteArray(msg, driverzhengShuOrg, pos)

                                        pos += driverzhengShuOrg
                                        ' The expiry date is 4 BCD bytes decoded as year, month,
                                        ' day.
                                        Dim belowDate(3) As Byte
                                        Array.Copy(msg, pos, belowDate, 0, belowDate.Length)
                                        .endDate = ConvertBcdHexToDateYYYYMMDD(belowDate)
                                    End With

                                    RaiseEvent recDriverInfo(sender, EnumDriverWorkState.登签, EnumDriverCardReadStatus.IC卡读卡成功, d, mc)
                                Else
                                    RaiseEvent recDriverInfo(sender, EnumDriverWorkState.登签, s, New ClassDriver, mc)
                                End If
                            Case 2
                                RaiseEvent recDriverInfo(sender, EnumDriverWorkState.退签, EnumDriverCardReadStatus.IC卡读卡成功, New ClassDriver, mc)
                        End Select
                    Else
                        ' Identity layout without a time: name (length taken from the first byte),
                        ' 20-byte card ID, 40-byte certificate number, authority length +
                        ' authority. It is reported as an identity upload with a successful card
                        ' read.
                        Dim di As New ClassDriver
                        With di
                            .DriverName = GetStringFromByteArray(msg, driverWorkType, pos)   ''这里面应该记错长度了(应该是8)，不过不影响就不改了
                            pos += driverWorkType
                            .DriverCardId = GetStringFromByteArray(msg, 20, pos)
                            pos += 20

                            .DriverZhengShu = GetStringFromByteArray(msg, 40, pos)
                            pos += 40
                            Dim driverzhengShuOrg As Byte = msg(pos)
                            pos += 1
                            .zhengShuOrg = GetStringFromByteArray(msg, driverzhengShuOrg, pos)
                        End With
                        RaiseEvent recDriverInfo(sender, EnumDriverWorkState.身份上报, EnumDriverCardReadStatus.IC卡读卡成功, di, mc)
                    End If

                Case EnumGBMsgDefine.定位数据批量上传
                    '上面的消息是要等物理器上传完毕后，才一次性上传的，所以这是一个缓存包
                    '措施:定位数据一条一条处理、同时判断是否是最后一个包，如果是最后一个包，发送ack。
                    '      如果不是不发ack
                    Dim pos As Integer = 0
                    Dim bd() As Byte = mc.Msgbody
                    ' Layout: a 2-byte item count, 1 reserved byte, then for each item a 2-byte
                    ' length followed by that many bytes of position data.
                    Dim cut As UInt16 = GetShortFromByteArray(bd, pos)
                    pos += 2
                    Dim reserve As Byte = bd(pos)
                    pos += 1
                    ' Only the last item is dispatched as needing an ack. With 3 items, items 0
                    ' and 1 go without and item 2 goes with it. A count of 0 dispatches nothing.
                    For i As Integer = 0 To cut - 1
                        Dim subPacketLen As UInt16 = GetShortFromByteArray(bd, pos)
                        pos += 2

                        Dim subPacket(subPacketLen - 1) As Byte
                        Array.Copy(bd, pos, subPacket, 0, subPacket.Length)
                        If i = cut - 1 Then
                            ' Each item is passed with isBatchUpload True and the whole batch body
                            ' as recBytes, so listeners can tell batch items from live reports.
                            BatchPosition(subPacket, mc, crcList, EnumGBIsNeedAck.需要确认, bd, True, mc.MsgID, oribytes, _is24bitLoadOn)
                        Else
                            BatchPosition(subPacket, mc, crcList, EnumGBIsNeedAck.不用确认, bd, True, mc.MsgID, oribytes, _is24bitLoadOn)
                        End If
                        pos += subPacket.Length
                    Next

                    ' After the whole batch, the oldest cached command for this terminal is sent.
                    BatchCacheCommand(mc)

                Case EnumGBMsgDefine.对讲协议上传
                    Dim pos As Integer = 0

                    ' The first byte is the intercom sub-command; the rest of the body depends on
                    ' it.
                    Dim msgSubType As EnumVoiceSubCmd = mc.Msgbody(pos)
                    pos += 1
                    Dim result As String
                    Select Case msgSubType
                        Case EnumVoiceSubCmd.对讲参数上传
                            ' Parameter-upload layout: 5-byte BCD ID, 10-byte BCD ID, channel,
                            ' lock flag, listen channel, listen flag, IP length + IP text, 2-byte
                            ' port. Each flag byte counts as True when nonzero.
                            Dim tid As String = GetBCDStr(mc.Msgbody, 5, pos)
                            pos += 5

                            Dim uid As String = GetBCDStr(mc.Msgbody, 10, pos)
                            pos += 10

                            Dim channelId As Byte = mc.Msgbody(pos) '频道号
                            pos += 1

                            Dim channelLock As Boolean = IIf(mc.Msgbody(pos) = 0, False, True)
                            pos += 1

                            Dim intentChannelId As Byte = mc.Msgbody(pos)
                            pos += 1

                            Dim listenStatus As Boolean = IIf(mc.Msgbody(pos) = 0, False, True)
                            pos += 1

                            Dim ipLen As Byte = mc.Msgbody(pos)
                            pos += 1
                            Dim ip As String = GetStringFromByteArray(mc.Msgbody, ipLen, pos)
                            pos += ipLen

                            Dim port As UInt16 = GetShortFromByteArray(mc.Msgbody, pos)

                            result = String.Format("用户ID:{0}，终端ID:{1}，对讲频道:{2}，频道锁定:{3}，监听频道:{4}，监听状态:{5}，服务器地址:{6}，端口:{7}", tid, uid, channelId, IIf(channelLock, "已锁定", "未锁定"), intentChannelId, IIf(listenStatus, "停止监听", "监听中"), ip, port)
                            RaiseEvent recVoiceUpload(sender, mc, msgSubType, result)
                        ' Error sub-commands carry one result byte, reported by its
                        ' EnumVoiceSubCmdResult name. Enum.GetName yields Nothing for a value with
                        ' no member. Other sub-commands raise no intercom event.
                        Case EnumVoiceSubCmd.建立连接_错误, EnumVoiceSubCmd.打开关闭对讲_错误, EnumVoiceSubCmd.设置监听_错误, EnumVoiceSubCmd.连接断开_错误, EnumVoiceSubCmd.通过TCP连接参数上报_错误, EnumVoiceSubCmd.禁止呼入


                            RaiseEvent recVoiceUpload(sender, mc, msgSubType, System.Enum.GetName(GetType(EnumVoiceSubCmdResult), mc.Msgbody(pos)))

                    End Select


                    ' Whatever the sub-command, the reply is also parsed as a general ack to clear
                    ' the pending command.
                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If
                Case EnumGBMsgDefine.终端上传音视频属性
                    Dim videoProperty As New StruGBAVProperty
                    ' A failed parse is logged with both the body and the raw frame. The event is
                    ' still raised with isSuccess False, so listeners see the attempt.
                    Dim isPropertySuccess As Boolean = videoProperty.FromBytes(mc.Msgbody)
                    If Not isPropertySuccess Then
                        My.Application.Log.WriteEntry(String.Format("终端上传音视频属性,解析错误：{0},原始包为：{1}", BitConverter.ToString(mc.Msgbody), BitConverter.ToString(oribytes)))
                    End If

                    RaiseEvent recAVProperty(sender, mc, videoProperty, isPropertySuccess)
                Case EnumGBMsgDefine.终端上传音视频资源列表
                    Dim pos As Integer = 0
                    ' Layout: 2-byte serial of the query, 4-byte item count, then items at a fixed
                    ' 28-byte stride. With 2 items they start at offsets 6 and 34. The stride does
                    ' not depend on how much FromBytes actually read.
                    Dim serialNo As UInt16 = GetShortFromByteArray(mc.Msgbody, pos)
                    pos += 2

                    Dim itemCount As Integer = GetInt32FromByteArray(mc.Msgbody, pos)
                    pos += 4

                    Dim itemList As New List(Of ClassGBVideoResourcesListFormatRet)
                    For i As Integer = 0 To itemCount - 1
                        Dim itemReturn As New ClassGBVideoResourcesListFormatRet
                        itemReturn.FromBytes(mc.Msgbody, pos)
                        pos += 28
                        itemList.Add(itemReturn)
                    Next

                    RaiseEvent recAVResourceList(sender, mc, itemList)
                Case EnumGBMsgDefine.终端上传乘客流量
                    Dim pos As Integer = 0
                    ' Two 6-byte BCD times (start and end), then the boarding and alighting counts
                    ' as 2-byte values.
                    Dim startTime As Date = GetDateFromBCDStrYYMMDDHHmmss(mc.Msgbody, pos)
                    pos += 6

                    Dim finishTime As Date = GetDateFromBCDStrYYMMDDHHmmss(mc.Msgbody, pos)
                    pos += 6

                    ' Each count is read unsigned and converted to Int16 through its text form. A
                    ' value above 32767 makes Int16.Parse throw, and the outer catch drops the
                    ' whole message.
                    Dim putOnCount As Int16 = Int16.Parse(GetShortFromByteArray(mc.Msgbody, pos))
                    pos += 2

                    Dim putoffCount As Int16 = Int16.Parse(GetShortFromByteArray(mc.Msgbody, pos))
                    RaiseEvent recPassengerCount(sender, mc, startTime, finishTime, putOnCount, putoffCount)
                Case EnumGBMsgDefine.文件上传完成通知
                    Dim pos As Integer = 0
                    ' Body: the 2-byte serial of the request being answered, then a 1-byte result.
                    Dim ackSerialNo As UInt16 = GetShortFromByteArray(mc.Msgbody, pos)
                    pos += 2
                    Dim ackResult As EnumACKResult = CType(mc.Msgbody(pos), EnumACKResult)
                    RaiseEvent recFileUploadFinish(sender, mc, ackSerialNo, ackResult)
                Case EnumGBMsgDefine.临时位置跟踪控制

                Case EnumGBMsgDefine.录音开始命令
                Case EnumGBMsgDefine.平台RSA公钥
                Case EnumGBMsgDefine.平台通用应答
                Case EnumGBMsgDefine.平台心跳
                Case EnumGBMsgDefine.删除多边形区域
                Case EnumGBMsgDefine.删除矩形区域
                Case EnumGBMsgDefine.删除路线

                Case EnumGBMsgDefine.设置圆形区域
                Case EnumGBMsgDefine.删除圆形区域
                Case EnumGBMsgDefine.设置电话本
                Case EnumGBMsgDefine.设置多边形区域
                Case EnumGBMsgDefine.设置矩形区域
                Case EnumGBMsgDefine.设置路线
                Case EnumGBMsgDefine.设置终端参数
                Case EnumGBMsgDefine.摄像头立即拍摄命令

                Case EnumGBMsgDefine.事件报告

                Case EnumGBMsgDefine.事件设置

                Case EnumGBMsgDefine.数据上行透传
                    ' The first byte is the transparent-data type; the remaining Length-1 bytes
                    ' are the payload.
                    Dim type As EnumGBDataTransType = mc.Msgbody(0)
                    Dim data(mc.Msgbody.Length - 2) As Byte
                    Array.Copy(mc.Msgbody, 1, data, 0, data.Length)
                    RaiseEvent recDataTransmitUpload(sender, mc, type, data)
                ' Layout: start position (28 bytes), end position (28 bytes), 4-byte operation ID,
                ' 4-byte rating ID, 1-byte rating, 2 reserved bytes, then the 4-byte dianZhaoID.
                ' That leaves startPos at 71. The trip record after it is parsed only when the
                ' body is longer than 137 bytes (71 + 66).
                Case EnumGBMsgDefine.运营数据上传

                    Dim bd(27) As Byte
                    Dim startPos As Integer = 0


                    '发车位置
                    startPos = 0
                    ReDim Preserve bd(27)
                    Array.Copy(mc.Msgbody, startPos, bd, 0, bd.Length)

                    startPos += bd.Length
                    ' Both position blocks reuse the same 28-byte buffer, so fromPos is fully
                    ' parsed before the second copy overwrites bd.
                    Dim fromPos As New ClassGBBasicPositionInfo
                    isWrite = fromPos.FromBytes(bd, mc.SimCard, _is24bitLoadOn)
                    '上车位置
                    Array.Copy(mc.Msgbody, startPos, bd, 0, bd.Length)
                    startPos += bd.Length
                    Dim toPos As New ClassGBBasicPositionInfo
                    isWrite = toPos.FromBytes(bd, mc.SimCard, _is24bitLoadOn)

                    '经营ID证
                    Dim yingYunID As UInt32 = GetUInt32FromByteArray(mc.Msgbody, startPos)
                    startPos += 4

                    '点名ID
                    Dim pingJiaID As UInt32 = GetUInt32FromByteArray(mc.Msgbody, startPos)
                    startPos += 4

                    '评价器数据
                    Dim pingJia As EnumPingJiaQi = CType(mc.Msgbody(startPos), EnumPingJiaQi)
                    startPos += 1

                    '保留
                    startPos += 2

                    ' Last fixed field before the optional trip tail; after it startPos is 71.
                    Dim dianZhaoID As UInt32 = GetUInt32FromByteArray(mc.Msgbody, startPos)
                    startPos += 4

                    '原始的包的长度-默认使用的字符中文，如果使用了ascii的长度则少一些
                    If mc.Msgbody.Length > startPos + 66 Then
                        ' The tail is copied into its own buffer and read from offset 0. Fields:
                        ' 6-byte ASCII plate, 16- and 19-byte ASCII fields, 5-byte BCD YYMMDDHHmm,
                        ' 2 BCD bytes hour/minute, three BCD amounts of 3, 2 and 3 bytes in
                        ' tenths, 2 BCD bytes minutes/seconds, a 3-byte BCD amount in tenths, a
                        ' 4-byte counter and a 1-byte payment mode. That is 66 bytes in all.
                        Dim tmpClass(mc.Msgbody.Length - startPos - 1) As Byte
                        Array.Copy(mc.Msgbody, startPos, tmpClass, 0, tmpClass.Length)


                        startPos = 0

                        Dim vehicleNo As String = System.Text.ASCIIEncoding.ASCII.GetString(tmpClass, startPos, 6)
                        startPos += 6

                        Dim yingYunZheng As String = GetStringFromByteArrayAscii(tmpClass, 16, startPos)
                        startPos += 16

                        Dim zhiGeZheng As String = GetStringFromByteArrayAscii(tmpClass, 19, startPos)
                        startPos += 19

                        Dim tmpdate As Date = GetDateFromBCDStrYYMMDDHHmm(tmpClass, startPos)
                        startPos += 5
                        ' This time keeps tmpdate's day and takes hour and minute from the next
                        ' two BCD bytes. With tmpdate at 08:10 and BCD 09 35, it gives 09:35 on
                        ' the same day. It is stored as endDate.
                        Dim beginDateTime As New Date(tmpdate.Year, tmpdate.Month, tmpdate.Day, GetBCDStr(tmpClass, 1, startPos), GetBCDStr(tmpClass, 1, startPos + 1), 0)
                        startPos += 2

                        ' The BCD digits are read as a decimal string and divided by 10. Example:
                        ' 00 12 34 gives "001234", which gives 123.4.
                        Dim countdistance As Decimal = GetBCDStr(tmpClass, 3, startPos) / 10
                        startPos += 3

                        Dim loadOffDistance As Decimal = GetBCDStr(tmpClass, 2, startPos) / 10
                        startPos += 2

                        Dim extendFei As Decimal = GetBCDStr(tmpClass, 3, startPos) / 10
                        startPos += 3

                        ' Minutes and seconds become seconds. Example: BCD 02 and 30 give 2*60 +
                        ' 30 = 150.
                        Dim weiTime As Integer = GetBCDStr(tmpClass, 1, startPos) * 60 + GetBCDStr(tmpClass, 1, startPos + 1)
                        startPos += 2

                        Dim tradeFei As Decimal = GetBCDStr(tmpClass, 3, startPos) / 10
                        startPos += 3

                        Dim currentCarNumber As UInt32 = GetUInt32FromByteArray(tmpClass, startPos)
                        startPos += 4


                        Dim tradeType As EnumTaxiPayMode = CType(tmpClass(startPos), EnumTaxiPayMode)
                        startPos += 1

                        ' The start and end coordinates come from the two position blocks parsed
                        ' at the top of this branch.
                        Dim tri As New ClassTaxiRunningInfo
                        With tri
                            .beginDate = tmpdate
                            .countDistance = countdistance
                            .createDate = Now
                            .currentCarNumber = currentCarNumber
                            .dianZhaoID = dianZhaoID
                            .endDate = beginDateTime
                            .endLat = toPos.Lat
                            .endLng = toPos.Lng
                            .extendFei = extendFei
                            .loadOffDistance = loadOffDistance
                            .pingJia = pingJia
                            .pingJiaID = pingJiaID
                            .startLat = fromPos.Lat
                            .startLng = fromPos.Lng
                            .terminalID = mc.SimCard
                            .tradeFei = tradeFei
                            .tradeType = tradeType
                            .vehicleNo = vehicleNo
                            .weiTimeSecond = weiTime
                            .yingYunID = yingYunID
                            .yingYunZheng = yingYunZheng
                            .zhiGeZheng = zhiGeZheng



                        End With
                        ' The event carries the raw frame as well as the parsed trip record.
                        RaiseEvent recTaxiRunningInfoUpload(sender, mc, oribytes, tri)
                    End If

                Case EnumGBMsgDefine.数据下行透传

                Case EnumGBMsgDefine.数据压缩上报
                    Dim startIndex As Integer = 0
                    ' Layout: a 4-byte length, then compressed data. Everything after the first 4
                    ' bytes is taken, whatever the length field says.
                    Dim zipDataLen As Integer = GetInt32FromByteArray(mc.Msgbody, startIndex)
                    startIndex += 4
                    ' A fixed 10-byte prefix is placed in front of the received bytes before UnZip
                    ' is called. The event below still gets the bytes without the prefix.
                    Dim packetHearder() As Byte = {31, 139, 8, 0, 0, 0, 0, 0, 4, 0}
                    Dim zipData() As Byte = packetHearder
                    Dim zipDataBody(mc.Msgbody.Length - 4 - 1) As Byte
                    Array.Copy(mc.Msgbody, startIndex, zipDataBody, 0, zipDataBody.Length)
                    Dim sub31 As Boolean = False

                    ' Appends the body after the prefix. Array.Resize allocates a new array, so
                    ' the prefix literal itself stays unchanged.
                    startIndex = zipData.Length
                    Array.Resize(zipData, zipData.Length + zipDataBody.Length)
                    Array.Copy(zipDataBody, 0, zipData, startIndex, zipDataBody.Length)

                    Dim zipString As String = ModuleZip.UnZip(zipData, sub31)

                    ' Listeners get both the compressed bytes and the decoded text.
                    RaiseEvent recZipDataUpload(sender, mc, zipDataBody, zipString)
                Case EnumGBMsgDefine.提问下发

                Case EnumGBMsgDefine.提问应答
                Case EnumGBMsgDefine.位置信息查询

                Case EnumGBMsgDefine.位置信息汇报  '不要返回com或者udp，要直接使用mc里面的tcpip
                    ' Location reports take the need-ack path; after parsing, any cached command
                    ' for this terminal is sent.
                    BatchPositionNoAck(mc, oribytes, False, oribytes, EnumGBIsNeedAck.需要确认)
                    BatchCacheCommand(mc)
                Case EnumGBMsgDefine.位置信息查询应答
                    ' The query reply's body starts with the 2-byte serial of the query.
                    ' BatchPositionQueryAck removes that serial from crcList and parses the rest
                    ' as a position; the reply is then parsed again as a general ack.
                    BatchPositionQueryAck(mc, oribytes, False, oribytes)
                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If

                Case EnumGBMsgDefine.文本信息下发

                Case EnumGBMsgDefine.文本信息上传
                    Try
                        ' The first byte is the text flag and the rest is text. This branch has
                        ' its own Try, so a bad body is logged with its bytes instead of the raw
                        ' frame.
                        Dim t As EnumGBTextMsgFlag = CType(mc.Msgbody(0), EnumGBTextMsgFlag)
                        Dim text(mc.Msgbody.Length - 2) As Byte
                        Array.Copy(mc.Msgbody, 1, text, 0, text.Length)
                        Dim recText As String = GetStringFromByteArray(text)
                        RaiseEvent recTxtMsgUpload(sender, mc, t, recText)
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "文本信息上传" & System.BitConverter.ToString(mc.Msgbody))
                    End Try
                Case EnumGBMsgDefine.信息点播菜单设置

                Case EnumGBMsgDefine.信息点播或取消


                Case EnumGBMsgDefine.信息服务

                Case EnumGBMsgDefine.行驶记录仪参数下传命令

                Case EnumGBMsgDefine.行驶记录仪数据采集命令

                Case EnumGBMsgDefine.行驶记录仪数据上传

                Case EnumGBMsgDefine.终端RSA公钥
                Case EnumGBMsgDefine.终端鉴权
                    Dim password As String = ""
                    ' The whole body is decoded as GBK text; a message without a body yields an
                    ' empty password.
                    If Not mc.Msgbody Is Nothing Then password = System.Text.Encoding.GetEncoding("GBK").GetString(mc.Msgbody)

                    RaiseEvent recTerminalJianQuan(sender, password, mc)

                Case EnumGBMsgDefine.远程升级结果通知
                    ' Byte 0 is the module and byte 1 the result, each cast to its enum. A body
                    ' shorter than 2 bytes throws into the outer catch before the ack is parsed.
                    RaiseEvent recTerminalUpdateResult(sender, mc.Msgbody(0), mc.Msgbody(1))

                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If

                Case EnumGBMsgDefine.终端控制
                Case EnumGBMsgDefine.终端通用应答
                    Dim na As New ClassGBNormalAck
                    ' Listeners see the ack before the cache is advanced. A failed parse is logged
                    ' with SIM, message ID and serial, and nothing is cleared.
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        RaiseEvent recTerminalNormalAck(sender, mc, na)
                        BatchCacheCommand(mc, na)
                    Else
                        My.Application.Log.WriteEntry(String.Format("{0}解析错误,msgid:{1},SerialNo:{2}", mc.SimCard, mc.MsgID, mc.SerialNo))
                    End If


                Case EnumGBMsgDefine.终端心跳
                    ' Heartbeats only raise the event; no reply is sent from here.
                    RaiseEvent recTerminalHeart(sender, mc)
                Case EnumGBMsgDefine.信息播报确认

                    ' The broadcast confirmation doubles as a general ack. Its own 7-byte body is
                    ' read afterwards: 2-byte ack serial, 2-byte ack ID, result, type, index.
                    Dim na As New ClassGBNormalAck
                    isWrite = na.FromBytes(mc)
                    If isWrite Then
                        BatchCacheCommand(mc, na)
                    End If


                    Dim ackStartPos As Integer = 0


                    Dim ackSerialNo As UInt16 = GetShortFromByteArray(mc.Msgbody, ackStartPos)
                    ackStartPos += 2
                    Dim ackId As UInt16 = GetShortFromByteArray(mc.Msgbody, ackStartPos)
                    ackStartPos += 2
                    Dim ackResult As EnumACKResult = CType(mc.Msgbody(ackStartPos), EnumACKResult)
                    ackStartPos += 1
                    Dim ackType As EnumAdvType = CType(mc.Msgbody(ackStartPos), EnumAdvType)
                    ackStartPos += 1
                    Dim ackIndex As Byte = mc.Msgbody(ackStartPos)

                    ' The type decides which queue sends the next piece: text uses the keyed
                    ' hashtable, phone notices use the TTS list. Both read mc.TITCP and its remote
                    ' address, so when TITCP is Nothing the call throws and the outer catch logs
                    ' it.
                    Select Case ackType
                        Case EnumAdvType.文本信息
                            CmdSendAdvMsgToTerminal(mc.SimCard, mc.TITCP, Nothing, mc.TITCP.RemoteIP, mc.TITCP.RemotePort, ackIndex, ackResult)
                        Case EnumAdvType.电话通知
                            CmdSendAdvMsgToTerminalTTS(mc.SimCard, mc.TITCP, Nothing, mc.TITCP.RemoteIP, mc.TITCP.RemotePort, ackIndex, ackResult)
                    End Select
                    RaiseEvent recVoiceAdvAck(sender, mc, ackResult, ackIndex, ackType)

                    If isWriteLog Then
                        My.Application.Log.WriteEntry(String.Format("ackSerialNo:{0}, ackID:{1}, ackResult:{2}, msgType:{3}, ackIndex:{4}", ackSerialNo, ackId, ackResult, ackType, ackIndex))
                    End If
                Case EnumGBMsgDefine.终端注册
                    Dim ctr As New ClassGBTerminalRegister
                    ' The register event is raised only when parsing succeeds. No reply is sent
                    ' here; TerminalRegisterACK builds one when called.
                    isWrite = ctr.FromBytes(mc, isWriteLog)
                    If isWrite Then
                        RaiseEvent recTerminalRegMsg(sender, ctr, mc)
                    End If
                Case EnumGBMsgDefine.终端注册应答

                Case EnumGBMsgDefine.终端注销

            End Select
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBTerminalMsgManager_RecEntirePacket" & System.BitConverter.ToString(sender))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a fully assembled multimedia upload to listeners; exceptions thrown by listeners
    ''' are logged here.
    ''' </summary>
    Private Sub multiMediaManager_recEntirePacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData) Handles multiMediaManager.recEntirePacket
        Try
            RaiseEvent recTerminalMultiMediaEntirePacket(o, mmd)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "multiMediaManager_recEntirePacket")
        End Try
    End Sub

    Private Sub multiMediaManager_recMsgPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData, ByVal mc As ClassGBMsgContent) Handles multiMediaManager.recMsgPacket
        Try
            ' Acknowledges the event-information upload with success first, then forwards the
            ' event's text form.
            SendNormalACKToTerminal(mc, mc.SerialNo, EnumGBMsgDefine.多媒体事件信息上传, EnumACKResult.成功_确认)
            RaiseEvent recTerminalMultiMediaMsgUpload(o, mmd.ToString, mc)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "multiMediaManager_recMsgPacket")
        End Try
    End Sub

    Private Sub multiMediaManager_recNeedResendPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData, ByVal resendArray As System.Array) Handles multiMediaManager.recNeedResendPacket
        Try
            ' The resend list from the multimedia manager is sent, without an ack, as the body of
            ' a resend request back to the connection that sent the data.
            BatchSendMsg(EnumGBMsgDefine.多媒体重传请求, resendArray, mmd.MsgContent, EnumGBIsNeedAck.不用确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "multiMediaManager_recNeedResendPacket")
        End Try
    End Sub

    ''' <summary>
    ''' Forwards photo data together with its position. Unlike the other handlers, exceptions from
    ''' listeners are not caught here.
    ''' </summary>
    Private Sub multiMediaManager_recPhotoDataPacket(ByVal o As Object, ByVal mmb As ClassGBMultiMediaBasic, ByVal mc As ClassGBMsgContent, ByVal gpsData As ClassGBBasicPositionInfo, ByVal mmd As ClassGBMultiMediaData) Handles multiMediaManager.recPhotoDataPacket
        RaiseEvent recTerminalPhotoPacket(o, mmb, mc, gpsData, mmd)
    End Sub
#End Region


#Region "车辆控制指令  单独列出"


    ''' <summary>
    ''' Comparison used by List.Sort to order query-reply parameters by ascending ParameterID.
    ''' </summary>
    Private Shared Function it(ByVal p1 As ClassGBTerminalParameter, ByVal p2 As ClassGBTerminalParameter) As Integer
        Return p1.ParameterID.CompareTo(p2.ParameterID)
    End Function


    Public Sub CmdRecordMultiMedia(ByVal mc As ClassGBMsgContent, ByVal recordAction As EnumRecordAction, ByVal recordTime As UInt16, ByVal saveFlag As EnumSaveFlag, ByVal sampleRate As EnumSampleRate)
        Try
            ' 5-byte body: action, 2-byte recording time, save flag, sample rate.
            Dim multiMediaData(4) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = recordAction
            startPos += 1

            Dim tmpRecordTime() As Byte = ConvertShortToArray(recordTime)
            Array.Copy(tmpRecordTime, 0, multiMediaData, startPos, tmpRecordTime.Length)
            startPos += tmpRecordTime.Length

            multiMediaData(startPos) = saveFlag
            startPos += 1

            multiMediaData(startPos) = sampleRate

            ' Sent to mc's connection as needing an ack.
            BatchSendMsg(EnumGBMsgDefine.录音开始命令, multiMediaData, mc, EnumGBIsNeedAck.需要确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdRecordMultiMedia")
        End Try
    End Sub

    ''' <summary>
    ''' 发送录音开始命令
    ''' </summary>
    ''' <param name="terminalid"></param>
    ''' <param name="tm"></param>
    ''' <param name="crcList"></param>
    ''' <param name="recordAction"></param>
    ''' <param name="recordTime"></param>
    ''' <param name="saveFlag"></param>
    ''' <param name="sampleRate"></param>
    ''' <remarks></remarks>
    Public Sub CmdRecordMultiMedia(ByVal terminalid As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal recordAction As EnumRecordAction, ByVal recordTime As UInt16, ByVal saveFlag As EnumSaveFlag, ByVal sampleRate As EnumSampleRate)
        Try
            ' Same 5-byte body as the mc overload. Delivery goes through the terminal manager's
            ' SendMsgToTerminal with the caller's crcList instead of this class's framing.
            Dim multiMediaData(4) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = recordAction
            startPos += 1

            Dim tmpRecordTime() As Byte = ConvertShortToArray(recordTime)
            Array.Copy(tmpRecordTime, 0, multiMediaData, startPos, tmpRecordTime.Length)
            startPos += tmpRecordTime.Length

            multiMediaData(startPos) = saveFlag
            startPos += 1

            multiMediaData(startPos) = sampleRate

            tm.SendMsgToTerminal(EnumGBMsgDefine.录音开始命令, terminalid, multiMediaData, crcList)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdRecordMultiMedia")
        End Try
    End Sub
    ''' <summary>
    ''' 发送上传多媒体数据命令
    ''' </summary>
    ''' <param name="terminalid"></param>
    ''' <param name="tm"></param>
    ''' <param name="crcList"></param>
    ''' <param name="multiMediaType"></param>
    ''' <param name="channelId"></param>
    ''' <param name="actionType"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <param name="deleteFlag"></param>
    ''' <remarks></remarks>
    Public Sub CmdStoreMultiMediaDataUpLoad(ByVal terminalid As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal multiMediaType As EnumMultiMediaType, ByVal channelId As Byte, _
                                             ByVal actionType As EnumGBMutiMediaEventCode, ByVal startTime As Date, ByVal endTime As Date, ByVal deleteFlag As EnumDeleteFlag)
        Try
            ' 16-byte body sized for type, channel, event code, two 6-byte BCD times and the
            ' delete flag (3 + 6 + 6 + 1).
            Dim multiMediaData(15) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = multiMediaType
            startPos += 1

            multiMediaData(startPos) = channelId
            startPos += 1

            multiMediaData(startPos) = actionType
            startPos += 1


            Dim tmpBcdTime() As Byte = ConvertDateToBcd(startTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            tmpBcdTime = ConvertDateToBcd(endTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            multiMediaData(startPos) = deleteFlag
            ' Delivered through the terminal manager and the caller's crcList, not through
            ' BatchSendMsg.
            tm.SendMsgToTerminal(EnumGBMsgDefine.存储多媒体数据上传, terminalid, multiMediaData, crcList)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdStoreMultiMediaDataUpLoad")
        End Try
    End Sub
    ''' <summary>
    ''' 发送上传多媒体数据命令
    ''' </summary>
    ''' <param name="mc"></param>
    ''' <param name="multiMediaType"></param>
    ''' <param name="channelId"></param>
    ''' <param name="actionType"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <param name="deleteFlag"></param>
    ''' <remarks></remarks>
    Public Sub CmdStoreMultiMediaDataUpLoad(ByVal mc As ClassGBMsgContent, ByVal multiMediaType As EnumMultiMediaType, ByVal channelId As Byte, _
                                             ByVal actionType As EnumGBMutiMediaEventCode, ByVal startTime As Date, ByVal endTime As Date, ByVal deleteFlag As EnumDeleteFlag)
        Try
            ' Same 16-byte layout as the terminal-manager overload, sent through BatchSendMsg to
            ' mc's connection with an ack.
            Dim multiMediaData(15) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = multiMediaType
            startPos += 1

            multiMediaData(startPos) = channelId
            startPos += 1

            multiMediaData(startPos) = actionType
            startPos += 1


            Dim tmpBcdTime() As Byte = ConvertDateToBcd(startTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            tmpBcdTime = ConvertDateToBcd(endTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            multiMediaData(startPos) = deleteFlag

            BatchSendMsg(EnumGBMsgDefine.存储多媒体数据上传, multiMediaData, mc, EnumGBIsNeedAck.需要确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdStoreMultiMediaDataUpLoad")
        End Try
    End Sub

    ''' <summary>
    ''' The route, region and photo senders below share one pattern. They serialize the object with
    ''' ToBytes, skip sending when it yields Nothing, and otherwise send as needing an ack. Route
    ''' setting is the one message ID that BatchSendSubMsg paces through the cache.
    ''' </summary>
    Public Sub CmdBatchRoadSet(ByVal cr As ClassRoad, ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim crt() As Byte = cr.ToBytes()
            If Not crt Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.设置路线, tid, crt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdBatchRoadSet")
        End Try
    End Sub

    ''' <summary>
    ''' The caller supplies which delete message ID goes out with the serialized body.
    ''' </summary>
    Public Sub CmdBatchRegionDelete(ByVal rd As ClassRegionDelete, ByVal cmd As EnumGBMsgDefine, ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim b() As Byte = rd.ToBytes
            If Not b Is Nothing Then
                BatchSendMsg(cmd, tid, b, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdRegionDelete")
        End Try
    End Sub
    ''' <summary>
    ''' Polygon body from the object's ToBytes; nothing is sent when it is Nothing.
    ''' </summary>
    Public Sub CmdBatchPolyGonRegion(ByVal pr As ClassPolyGon, ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim pb() As Byte = pr.ToBytes()
            If Not pb Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.设置多边形区域, tid, pb, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdPolyGonRegion")
        End Try
    End Sub

    ''' <summary>
    ''' Rectangle body from the object's ToBytes; nothing is sent when it is Nothing.
    ''' </summary>
    Public Sub CmdBatchRectangleRegion(ByVal rr As ClassRectangleRegion, ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim rb() As Byte = rr.ToBytes()
            If Not rb Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.设置矩形区域, tid, rb, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdRectangleRegion")
        End Try
    End Sub
    ''' <summary>
    ''' Circle body from the object's ToBytes; nothing is sent when it is Nothing.
    ''' </summary>
    Public Sub CmdBatchCircleRegion(ByVal cr As ClassCircleRegion, ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim cb() As Byte = cr.ToBytes()
            If Not cb Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.设置圆形区域, tid, cb, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdCircleRegion")
        End Try
    End Sub
    ''' <summary>
    ''' 检索多媒体数据
    ''' </summary>
    ''' <param name="terminalId"></param>
    ''' <param name="tm"></param>
    ''' <param name="crcList"></param>
    ''' <param name="multiMediaType"></param>
    ''' <param name="channelID"></param>
    ''' <param name="actionType"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <remarks></remarks>
    Public Sub CmdSavedMultimediaSearch(ByVal terminalId As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal multiMediaType As EnumMultiMediaType, ByVal channelID As Byte, ByVal actionType As EnumGBMutiMediaEventCode, ByVal startTime As Date, ByVal endTime As Date)
        Try
            ' 15-byte body: type, channel, event code and two 6-byte BCD times. Unlike the upload
            ' command, there is no delete flag.
            Dim multiMediaData(14) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = multiMediaType
            startPos += 1

            multiMediaData(startPos) = channelID
            startPos += 1

            multiMediaData(startPos) = actionType
            startPos += 1

            Dim tmpBcdTime() As Byte = ConvertDateToBcd(CType(startTime, Date))
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            tmpBcdTime = ConvertDateToBcd(endTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            ' Delivered through the terminal manager with the caller's crcList.
            tm.SendMsgToTerminal(EnumGBMsgDefine.存储多媒体数据检索, terminalId, multiMediaData, crcList)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSavedMultimediaSearch")
        End Try
    End Sub
    Public Sub CmdSavedMultimediaSearch(ByVal mc As ClassGBMsgContent, ByVal multiMediaType As EnumMultiMediaType, ByVal channelID As Byte, ByVal actionType As EnumGBMutiMediaEventCode, ByVal startTime As Date, ByVal endTime As Date)
        Try
            ' Same 15-byte layout, sent to mc's connection with an ack.
            Dim multiMediaData(14) As Byte
            Dim startPos As Integer = 0

            multiMediaData(startPos) = multiMediaType
            startPos += 1

            multiMediaData(startPos) = channelID
            startPos += 1

            multiMediaData(startPos) = actionType
            startPos += 1

            Dim tmpBcdTime() As Byte = ConvertDateToBcd(CType(startTime, Date))
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            tmpBcdTime = ConvertDateToBcd(endTime)
            Array.Copy(tmpBcdTime, 0, multiMediaData, startPos, tmpBcdTime.Length)
            startPos += tmpBcdTime.Length

            BatchSendMsg(EnumGBMsgDefine.存储多媒体数据检索, multiMediaData, mc, EnumGBIsNeedAck.需要确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSavedMultimediaSearch")
        End Try
    End Sub

    Public Sub CmdTakePhoto(ByVal tid As String, ByVal itcp As TITCP, ByVal tc As ClassMultiMediaTakePhoto, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' The photo command body comes from the take-photo object; a Nothing result sends
            ' nothing.
            Dim cama() As Byte = tc.ToBytes()
            If Not cama Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.摄像头立即拍摄命令, tid, cama, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTakePhoto")
        End Try
    End Sub

#End Region


#Region "定位基本信息上传"

    Public Sub BatchPositionQueryAck(ByVal mc As ClassGBMsgContent, ByVal recBytes() As Byte, ByVal isBatchUpload As Boolean, ByVal oriData As Byte())
        Try
            ' Strips the 2-byte serial of the original query and removes that serial from crcList.
            ' The remaining bytes are parsed as a position that needs an ack.
            Dim originSerialNo As UInt16 = GetWordFromByte(mc.Msgbody, 0)
            crcList.Remove(originSerialNo)
            Dim newMsgBody(mc.Msgbody.Length - 2 - 1) As Byte
            Array.Copy(mc.Msgbody, 2, newMsgBody, 0, newMsgBody.Length)
            BatchPosition(newMsgBody, mc, crcList, EnumGBIsNeedAck.需要确认, recBytes, isBatchUpload, mc.MsgID, oriData, _is24bitLoadOn)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchPositionQueryAck")
        End Try
    End Sub
    Public Sub BatchPositionNoAck(ByVal mc As ClassGBMsgContent, ByVal recBytes() As Byte, ByVal isBatchUpload As Boolean, ByVal oriData As Byte(), ByVal isNeedAck As EnumGBIsNeedAck)
        Try
            ' Parses the whole message body as one position, with the caller's ack flag and this
            ' class's crcList.
            Dim body() As Byte = mc.Msgbody
            BatchPosition(body, mc, crcList, isNeedAck, recBytes, isBatchUpload, mc.MsgID, oriData, _is24bitLoadOn)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchPositionQueryAck")
        End Try
    End Sub
    Public Sub BatchPosition(ByVal body() As Byte, ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte, ByVal isNeedAck As EnumGBIsNeedAck, ByVal recBytes() As Byte, ByVal isBatchUpload As Boolean, ByVal srcCmd As EnumGBMsgDefine, ByVal oriData As Byte(), ByVal is24bitLoadOn As Boolean)
        Try
            ' The parser is chosen by length: exactly 28 bytes is a basic position, any other
            ' length goes to the extended parser. Events are raised only when the parser reports
            ' success, with recBytes as the sender.
            If body.Length = 28 Then
                Dim bpi As New ClassGBBasicPositionInfo
                Dim isWrite As Boolean = bpi.FromBytes(body, mc.SimCard, is24bitLoadOn)
                If isWrite Then
                    RaiseEvent recTerminalBasicPositionInfo(recBytes, bpi, mc, isNeedAck, isBatchUpload, body, oriData)
                End If
            Else
                'body.Length > 28
                Dim epi As New ClassGBExtPositionInfo
                Dim isWrite As Boolean = epi.FromBytes(body, mc.SimCard, recBytes, srcCmd, oriData, is24bitLoadOn)
                If isWrite Then
                    RaiseEvent recTerminalExtPositionInfo(recBytes, epi, mc, isNeedAck, isBatchUpload, body)
                End If
            End If
            If isNeedAck = EnumGBIsNeedAck.需要确认 Then
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchPosition" & System.BitConverter.ToString(oriData))    '20170518插入oridata
        End Try
    End Sub
#End Region

#Region "终端注册应答"
    ''' <summary>
    ''' 发送终端注册应答
    ''' </summary>
    ''' <param name="mc"></param>
    ''' <param name="track"></param>
    ''' <remarks></remarks>
    Public Sub TerminalRegisterACK(ByVal mc As ClassGBMsgContent, ByVal track As ClassGBTerminalRegisterAck)
        Try
            ' A Nothing body is logged and no reply is sent. The register reply never needs an
            ' ack.
            Dim msgbody() As Byte = track.ToBytes()
            If Not msgbody Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.终端注册应答, track.ToBytes(), mc, EnumGBIsNeedAck.不用确认) '终端注册不需要三次握手
            Else
                My.Application.Log.WriteEntry("ClassGBTerminalRegisterAck 信息解析失败")
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TerminalRegisterACK")
        End Try
    End Sub
#End Region

#Region "数据下行透传"
    Public Sub CmdDataDownLoadTransMit(ByVal simcard As String, ByVal itcp As TITCP, ByVal type As EnumGBDataTransType, ByVal body() As Byte, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Body is the 1-byte type followed by the payload, so a 3-byte payload gives a 4-byte
            ' body. It is sent without an ack.
            Dim tmpBody(body.Length + 1 - 1) As Byte
            Dim pos As Integer = 0
            tmpBody(pos) = type
            pos += 1
            Array.Copy(body, 0, tmpBody, pos, body.Length)
            BatchSendMsg(EnumGBMsgDefine.数据下行透传, simcard, tmpBody, itcp, EnumGBIsNeedAck.不用确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdDataDownLoadTransMit")
        End Try
    End Sub
#End Region

#Region "平台的各种命令--一体化"
    Public Sub CmdTerminalUnreg(ByVal simCard As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Empty body; BatchSendMsg still frames one zero-length packet that needs an ack.
            Dim body(0) As Byte
            Array.Resize(body, 0)
            BatchSendMsg(EnumGBMsgDefine.终端注销, simCard, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalUnreg")
        End Try
    End Sub

    ''' <summary>
    ''' 查询位置基本信息
    ''' </summary>
    ''' <param name="simCard"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdQueryPosition(ByVal simCard As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Empty-body query. The terminal's reply arrives as 位置信息查询应答 and is parsed by
            ' BatchPositionQueryAck.
            Dim body(0) As Byte
            Array.Resize(body, 0)
            BatchSendMsg(EnumGBMsgDefine.位置信息查询, simCard, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdQueryPosition")
        End Try
    End Sub
    ''' <summary>
    ''' 位置跟踪
    ''' </summary>
    ''' <param name="tid"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <param name="interval"></param>
    ''' <param name="continueTime"></param>
    ''' <remarks></remarks>
    Public Sub CmdPositionTrack(ByVal tid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal interval As Integer, ByVal continueTime As Integer)
        Try
            ' 6-byte body: 2-byte interval followed by 4-byte duration.
            Dim body(5) As Byte
            Dim tmpinterval() As Byte = ConvertShortToArray(interval)
            Dim tmpContinuteTime() As Byte = ConvertInt32ToArray(continueTime)
            Array.Copy(tmpinterval, 0, body, 0, 2)
            Array.Copy(tmpContinuteTime, 0, body, 2, 4)
            BatchSendMsg(EnumGBMsgDefine.临时位置跟踪控制, tid, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdPositionTrack")
        End Try
    End Sub
    Public Sub QueryTerminalParameter(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Queries with an empty body.
            Dim body(0) As Byte
            Array.Resize(body, 0)
            BatchSendMsg(EnumGBMsgDefine.查询终端参数, terminalID, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "QueryTerminalParameter")
        End Try
    End Sub
    ''' <summary>
    ''' 控制终端关机
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlOff(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Each control wrapper passes one command code to CmdTerminalControlNormal.
            CmdTerminalControlNormal(terminalID, EnumGBTerminalControlCmd.终端关机, itcp, udpServer, ip, port, EnumGBIsNeedAck.不用确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalOff")
        End Try
    End Sub
    ''' <summary>
    ''' 控制终端复位
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlReset(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        ' Reset goes through the same single-byte control body as the other wrappers.
        CmdTerminalControlNormal(terminalID, EnumGBTerminalControlCmd.终端复位, itcp, udpServer, ip, port, EnumGBIsNeedAck.不用确认)
    End Sub

    ''' <summary>
    ''' 控制终端恢复出厂设置
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlRestoreDefault(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        CmdTerminalControlNormal(terminalID, EnumGBTerminalControlCmd.终端恢复出厂设置, itcp, udpServer, ip, port, EnumGBIsNeedAck.不用确认)
    End Sub

    ''' <summary>
    ''' 控制终端关闭数据通信 
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlCloseCommunicate(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        CmdTerminalControlNormal(terminalID, EnumGBTerminalControlCmd.关闭数据通信, itcp, udpServer, ip, port, EnumGBIsNeedAck.不用确认)

    End Sub

    ''' <summary>
    ''' 控制终端关闭所有无线通信
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlCloseCommunicateAll(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        CmdTerminalControlNormal(terminalID, EnumGBTerminalControlCmd.关闭所有无线通信, itcp, udpServer, ip, port, EnumGBIsNeedAck.不用确认)
    End Sub

    Private Sub CmdTerminalControlNormal(ByVal terminalID As String, ByVal cmd As EnumGBTerminalControlCmd, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal isNeedAck As EnumGBIsNeedAck)
        Try
            ' The body is the single command byte from CmdNormal. The message is sent with the
            ' need-ack flag set right here.
            Dim b() As Byte = CmdNormal(cmd)
            BatchSendMsg(EnumGBMsgDefine.终端控制, terminalID, b, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalReset")
        End Try
    End Sub

    ''' <summary>
    ''' 控制终端升级
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalControlUpgrade(ByVal serverIp As String, ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, Optional ByVal tcpPort As UInt16 = Nothing, Optional ByVal udpPort As UInt16 = Nothing, Optional ByVal time As UInt16 = 3600, Optional ByVal ftpUsername As String = Nothing, Optional ByVal ftpPass As String = Nothing, Optional ByVal hdVer As String = Nothing, Optional ByVal firmVer As String = Nothing)
        Try
            ' Builds the upgrade control body with no manufacturer ID. When building fails it
            ' returns Nothing and nothing is sent.
            Dim b() As Byte = CmdTerminalControlUpgrade(serverIp, tcpPort, udpPort, Nothing, hdVer, firmVer, time, ftpUsername, ftpPass)

            If Not b Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.终端控制, terminalID, b, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalControlUpgrade")
        End Try
    End Sub

    ''' <summary>
    ''' 控制终端断油断电
    ''' </summary>
    ''' <param name="cutStatus"></param>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdTerminalCut(ByVal cutStatus As ClassGBVehicleControlFlag.车门控制, ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' The body is one byte: the control-flag byte carrying the requested door state.
            Dim vc As New ClassGBVehicleControl
            vc.ControlFlag.Door = cutStatus
            Dim cut(0) As Byte
            cut(0) = vc.ToByte()
            BatchSendMsg(EnumGBMsgDefine.车辆控制, terminalID, cut, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalCut")
        End Try
    End Sub


    ''' <summary>
    ''' 信息服务
    ''' </summary>
    ''' <param name="cis"></param>
    ''' <param name="terminalid"></param>
    ''' <param name="ITCP"></param>
    ''' <remarks></remarks>
    Public Sub CmdInformationService(ByVal cis As ClassGBInformationService, ByVal terminalid As String, ByVal ITCP As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' The information-service senders below all serialize the object, skip when it is
            ' Nothing, and send with an ack.
            Dim body() As Byte = cis.ToBytes
            If Not body Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.信息服务, terminalid, body, ITCP, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdInformationService")
        End Try
    End Sub
    Public Sub CmdInformationDB(ByVal dd As ClassGBInformationDB, ByVal terminalid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' On-demand body from the object's ToBytes, sent with an ack.
            Dim body() As Byte = dd.ToBytes()
            If Not body Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.信息点播或取消, terminalid, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdInformationDB")
        End Try
    End Sub
    Public Sub CmdInformationDDMenuSet(ByVal iDDMS As ClassGBInfomationDDSet, ByVal terminalid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Menu body from the object's ToBytes, sent with an ack.
            Dim body() As Byte = iDDMS.ToBytes
            If Not body Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.信息点播菜单设置, terminalid, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdInformationDDMenuSet")
        End Try
    End Sub

    Public Function CmdGetQuestionAnswer(ByVal body() As Byte) As ClassGBQuestionAnswer
        Dim rc As New ClassGBQuestionAnswer
        Try
            Dim startPos As Integer = 0
            With rc
                ' Reply body: the 2-byte serial of the question, then the 1-byte answer ID.
                Dim serialNo As UInt32 = GetWordFromByte(body, startPos)
                startPos += 2
                .AnswerID = body(startPos)
                Dim index As Integer = 0
                ' Finds the question sent with that serial and, inside it, the answer with that
                ' ID. index comes back as the question's position in questionDownloadList.
                Dim ga As ClassGBQuestionAnswer = GetQuestionAnswerInQDL(serialNo, .AnswerID, index)
                If ga IsNot Nothing Then
                    ' The matched answer is removed from its question, so a second reply with the
                    ' same ID no longer matches.
                    questionDownloadList(index).QuestionAnswerList.Remove(ga)
                End If
                ' Returns the matched answer, or Nothing when nothing matches; rc is returned only
                ' after an exception was logged.
                Return ga
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetQuestionAnswer")
        End Try
        Return rc
    End Function
    Private Function GetQuestionAnswerInQDL(ByVal serialNo As UInt16, ByVal answerID As Byte, ByRef index As Integer) As ClassGBQuestionAnswer
        Try
            Dim i As Integer = 0
            For Each qd As ClassGBQuestionDownload In questionDownloadList

                ' Matches on the serial stored on the question for its ack. The first question
                ' with both a matching serial and the answer ID wins.
                If qd.SerialNoForAck = serialNo Then
                    Dim indexQA As Integer = qd.IsContainsAnswerId(answerID)

                    If indexQA >= 0 Then
                        index = i
                        Return qd.QuestionAnswerList(indexQA)
                    End If
                End If
                i += 1
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetQuestionAnswerInQDL")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 问题
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CmdQuestionAnswer(ByVal qd As ClassGBQuestionDownload, ByVal serialNo As UInt16, ByVal terminalid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' 3-byte body: the serial being answered, then the ID of the first answer in qd.
            Dim body(2) As Byte
            Dim tmp() As Byte = ConvertShortToArray(serialNo)
            Array.Copy(tmp, 0, body, 0, 2)
            body(2) = qd.QuestionAnswerList(0).AnswerID
            BatchSendMsg(EnumGBMsgDefine.提问应答, terminalid, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdQuestionAnswer")
        End Try
    End Sub
    ''' <summary>
    ''' 提问下发
    ''' </summary>
    ''' <param name="qd"></param>
    ''' <remarks></remarks>
    Public Sub CmdQuestionDownload(ByVal qd As ClassGBQuestionDownload, ByVal terminalid As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim body() As Byte = qd.ToBytes()
            If Not body Is Nothing Then
                ' Stored before sending, so CmdGetQuestionAnswer can match the terminal's reply.
                questionDownloadList.Add(qd)
                BatchSendMsg(EnumGBMsgDefine.提问下发, terminalid, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdQuestionDownload")
        End Try
    End Sub
    Public Sub CmdEventBatchEvent(ByVal ces As ClassGBEventSet, ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Event-set body from the object; nothing is sent when it is Nothing.
            Dim body() As Byte = ces.Tobytes()
            If Not body Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.事件设置, terminalID, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdEventBatchEvent1")
        End Try
    End Sub

    Public Sub CmdEventBatchEvent(ByVal crcList As ClassCrcSendByte, ByVal ces As ClassGBEventSet, ByVal terminalID As String, ByVal tm As ClassTerminalManager)
        Try
            ' Terminal-manager variant; delivery uses the caller's crcList.
            Dim body() As Byte = ces.Tobytes()
            If Not body Is Nothing Then
                tm.SendMsgToTerminal(EnumGBMsgDefine.事件设置, terminalID, body, crcList)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdEventBatchEvent")
        End Try
    End Sub
    Public Sub CmdEventDeleteAllEvent(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim body(0) As Byte
            ' Both event-delete overloads send a one-byte body of 0.
            body(0) = 0
            BatchSendMsg(EnumGBMsgDefine.事件设置, terminalID, body, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdEventDeleteAllEvent")
        End Try
    End Sub
    Public Sub CmdEventDeleteAllEvent(ByVal terminalID As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte)
        Try
            Dim body(0) As Byte
            body(0) = 0
            ' Terminal-manager variant of the same one-byte body.
            tm.SendMsgToTerminal(EnumGBMsgDefine.事件设置, terminalID, body, crcList)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdEventDeleteAllEvent")
        End Try
    End Sub
    ''' <summary>
    ''' 文本信息下发
    ''' </summary>
    ''' <param name="txtMsg"></param>
    ''' <remarks></remarks>
    Public Sub CmdSendTextMsgToTerminal(ByVal txtMsg As ClassGBTextMsg, ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Sends the serialized text with an ack; nothing is sent on Nothing.
            Dim msg() As Byte = txtMsg.ToBytes()
            If Not msg Is Nothing Then
                BatchSendMsg(EnumGBMsgDefine.文本信息下发, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendMsgToTerminal")

        End Try
    End Sub
    ''' <summary>
    ''' Pending text-broadcast blocks keyed by KeyValuePair(terminal ID, block index), in a
    ''' synchronized wrapper. KeyValuePair equality compares both parts, so each terminal/index pair
    ''' is a single entry.
    ''' </summary>
    Private voiceAdvMsgHash As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Pending phone-notice packets in send order. Several entries can share a terminal ID; lookups
    ''' always take the first one for that terminal.
    ''' </summary>
    Private voiceAdvMsgHashTTS As New List(Of KeyValuePair(Of String, Byte()))
    ''' <summary>
    ''' Linear search for the first entry of tid. When there is none, a pair with a Nothing value is
    ''' returned, which callers test for instead of Nothing.
    ''' </summary>
    Private Function GetKVFromHashTTS(ByVal tid As String) As KeyValuePair(Of String, Byte())
        For Each kv As KeyValuePair(Of String, Byte()) In voiceAdvMsgHashTTS

            If kv.Key = tid Then
                Return kv
            End If
        Next
        Return New KeyValuePair(Of String, Byte())(tid, Nothing)
    End Function
    Public Sub CmdSendAdvMsgToTerminalTTS(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal ackIndex As Byte, ByVal result As EnumACKResult)
        ' Only success advances the queue: the current first entry for the terminal is removed and
        ' the next one for it is sent. Failure and error only log; nothing is resent.
        If (voiceAdvMsgHashTTS.Count > 0) Then
            '确认前一个成功，则需要发下一个，如果失败，则需要重新发送

            Select Case result
                Case EnumACKResult.成功_确认
                    Dim kv As KeyValuePair(Of String, Byte()) = GetKVFromHashTTS(terminalID)
                    If Not kv.Value Is Nothing Then
                        ' List.Remove matches the pair by key and by the same array reference, so
                        ' exactly the entry just found is removed.
                        voiceAdvMsgHashTTS.Remove(kv)
                        ' After the removal, the first remaining entry for this terminal is the
                        ' next piece in the order CmdSendAdvMsgToTerminal queued them.
                        kv = GetKVFromHashTTS(terminalID)
                        If Not kv.Value Is Nothing Then
                            BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, kv.Value, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                            My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，发送下一包{2}", terminalID, ackIndex - 1, ackIndex))
                        End If
                    End If
                Case EnumACKResult.失败
                    My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，失败，重发{2}", terminalID, ackIndex, 0))
                Case EnumACKResult.消息有误
                    My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，消息有误:{2}", terminalID, ackIndex, 0))

            End Select

        Else
            My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，已发完", terminalID, ackIndex))
        End If
    End Sub
    Public Sub CmdSendAdvMsgToTerminal(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal ackIndex As Byte, ByVal result As EnumACKResult)
        ' Acts only when block ackIndex for this terminal is pending. Success removes it and sends
        ' block ackIndex+1 if present; failure resends the same block; error only logs. Example
        ' with blocks 0–2: a success ack for 1 removes block 1 and sends block 2.
        If voiceAdvMsgHash.ContainsKey(New KeyValuePair(Of String, Byte)(terminalID, ackIndex)) Then
            '确认前一个成功，则需要发下一个，如果失败，则需要重新发送
            Dim msg() As Byte
            Select Case result
                Case EnumACKResult.成功_确认
                    voiceAdvMsgHash.Remove(New KeyValuePair(Of String, Byte)(terminalID, ackIndex))
                    ' Byte arithmetic: an ackIndex of 255 overflows here, and since this method
                    ' has no Try the exception reaches the caller.
                    ackIndex += 1
                    ' Hashtable.Item returns Nothing for a missing key, which ends the sequence
                    ' after the last block.
                    msg = CType(voiceAdvMsgHash.Item(New KeyValuePair(Of String, Byte)(terminalID, ackIndex)), Byte())
                    If Not msg Is Nothing Then
                        BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                        My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，发送下一包{2}", terminalID, ackIndex - 1, ackIndex))
                    End If
                Case EnumACKResult.失败
                    ' Failure leaves the block in the table, so a later success ack for the same
                    ' index can still advance.
                    msg = CType(voiceAdvMsgHash.Item(New KeyValuePair(Of String, Byte)(terminalID, ackIndex)), Byte())
                    If Not msg Is Nothing Then
                        BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                        My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，失败，重发{2}", terminalID, ackIndex, BitConverter.ToString(msg)))
                    End If
                Case EnumACKResult.消息有误
                    Dim msg1() As Byte = CType(voiceAdvMsgHash.Item(New KeyValuePair(Of String, Byte)(terminalID, ackIndex)), Byte())
                    If Not msg1 Is Nothing Then
                        My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，消息有误:{2}", terminalID, ackIndex, BitConverter.ToString(msg1)))
                    End If
            End Select
        Else
            ' Also reached for acks whose block was already removed or never queued.
            My.Application.Log.WriteEntry(String.Format("终端{0}的确认{1}，已发完", terminalID, ackIndex))
        End If
    End Sub
    ''' <summary>
    ''' 优化模式：终端的电话、文本拼接在一个Hash中
    ''' 确认时，根据地址，索引，取出后一个包，进行发送
    ''' </summary>
    ''' <param name="advType">文本/电话</param>
    ''' <param name="advContentStr"></param>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <param name="advProperty"></param>
    ''' <remarks></remarks>
    Public Sub CmdSendAdvMsgToTerminal(ByVal advType As EnumAdvType, ByVal advContentStr As String, ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal advProperty As String)
        Try
            Select Case advType
                Case EnumAdvType.文本信息

                    ' Text: the UTF-8 bytes are cut by SplitArrayToBlocks with 600. Each block
                    ' becomes type, block count, block index, 2-byte length, data, and is stored
                    ' in voiceAdvMsgHash. Only block 0 is sent now; later blocks follow through
                    ' CmdSendAdvMsgToTerminal as acks arrive.
                    Dim utf8Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(advContentStr)
                    Dim advBlockList As ArrayList = ModuleFuctions.SplitArrayToBlocks(utf8Bytes, 600)
                    ' Block index and count are bytes, so more than 255 blocks overflows. The
                    ' catch logs it, and the blocks already added stay in the table.
                    Dim i As Byte = 0
                    While (i < advBlockList.Count)
                        Dim advBlock() As Byte, utf8Block As Byte()
                        utf8Block = CType(advBlockList(i), Byte())

                        ' 5 header bytes plus the block.
                        ReDim advBlock(utf8Block.Length + 1 + 1 + 1 + 2 - 1)
                        Dim advPos As Integer = 0
                        advBlock(advPos) = advType
                        advPos += 1

                        advBlock(advPos) = advBlockList.Count
                        advPos += 1

                        advBlock(advPos) = i
                        advPos += 1

                        Dim utf8BlockLen() As Byte = ConvertShortToArray(utf8Block.Length)
                        Array.Copy(utf8BlockLen, 0, advBlock, advPos, utf8BlockLen.Length)
                        advPos += utf8BlockLen.Length

                        Array.Copy(utf8Block, 0, advBlock, advPos, utf8Block.Length)
                        ' Hashtable.Add throws on a key already present. Starting a new text for a
                        ' terminal whose earlier blocks are still pending therefore throws here,
                        ' the catch logs it, and nothing is sent.
                        voiceAdvMsgHash.Add(New KeyValuePair(Of String, Byte)(terminalID, i), advBlock)
                        i += 1
                    End While
                    Dim ackIndex As Byte = 0
                    Dim advData() As Byte = CType(voiceAdvMsgHash.Item(New KeyValuePair(Of String, Byte)(terminalID, ackIndex)), Byte())

                    ''单包的话，此处应该在后面加上一些数据  单包的话应该不用加内容，只发评估数量
                    Dim bb As Byte() = {}
                    ' Appending bb, an empty array, leaves the first block unchanged.
                    If Not advData Is Nothing Then
                        Dim oriadvData As Integer = advData.Length
                        Array.Resize(advData, advData.Length + bb.Length)
                        Array.Copy(bb, 0, advData, oriadvData, bb.Length)
                        BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, advData, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                    End If
                Case EnumAdvType.电话通知
                    ' Phone notice: the text is split on commas, and each part becomes its own
                    ' queued packet. Only the first queued entry for the terminal is sent now;
                    ' later ones go out from CmdSendAdvMsgToTerminalTTS on success acks.
                    Dim ai As Integer = 0 '提示信息编号
                    Dim sArray() As String = advContentStr.Split(",")
                    For Each r As String In sArray

                        Dim gbkAdv() As Byte = System.Text.Encoding.GetEncoding("gb2312").GetBytes(r)
                        'advType 0x02 0x01 0x00 0x00ff 0xHHHHHHHH
                        Dim advData(gbkAdv.Length + 1 + 1 + 2 + 1 - 1) As Byte

                        ' Packet layout: type, 1, TTS flag, 2-byte text length, GB2312 text, then
                        ' the storage-position extension.
                        Dim p As Integer = 0
                        advData(p) = advType
                        p += 1

                        advData(p) = 1
                        p += 1

                        advData(p) = EnumTTSBaoLiuBit.均TTS合成播报
                        p += 1


                        ' The length is the byte count after GB2312 encoding, not the character
                        ' count.
                        Dim gbkAdvLen() As Byte = ConvertShortToArray(gbkAdv.Length)
                        Array.Copy(gbkAdvLen, 0, advData, p, gbkAdvLen.Length)
                        p += gbkAdvLen.Length

                        Array.Copy(gbkAdv, 0, advData, p, gbkAdv.Length)
                        p += gbkAdv.Length

                        Dim advPara() As String = advProperty.Split(",")

                        Dim tmpAdvPara(-1) As Byte
                        ' Storage-position extension: 4 bytes from GetAdvExtinfo, holding the id,
                        ' length 2, then this part's index ai (0, 1, 2…).
                        Dim advTmp As Byte() = GetAdvExtinfo(EnumAdvExtProperty.存储位置, ai)
                        Dim ttmp As Integer = tmpAdvPara.Length
                        Array.Resize(tmpAdvPara, tmpAdvPara.Length + advTmp.Length)
                        Array.Copy(advTmp, 0, tmpAdvPara, ttmp, advTmp.Length)
                        ' Grows advData by the extension's length and writes it at p, directly
                        ' after the text.
                        Array.Resize(advData, advData.Length + tmpAdvPara.Length)
                        Array.Copy(tmpAdvPara, 0, advData, p, tmpAdvPara.Length)

                        voiceAdvMsgHashTTS.Add(New KeyValuePair(Of String, Byte())(terminalID, advData))
                        ai += 1 ' 索引
                    Next
                    Dim ackIndex As Byte = 0
                    ' If the terminal already had entries queued, the oldest of those is sent, not
                    ' the one just built.
                    Dim firstAdv As KeyValuePair(Of String, Byte()) = GetKVFromHashTTS(terminalID)
                    If Not firstAdv.Value Is Nothing Then

                        ''单包的话，此处应该在后面加上一些数据  单包的话应该不用加内容，只发评估数量
                        BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, firstAdv.Value, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                    End If

                Case EnumAdvType.议题通知
                    ' Topic notice: one packet with the whole text, followed by play-interval and
                    ' play-count extensions. It is sent directly and not queued for acks.
                    Dim gbkAdv() As Byte = System.Text.Encoding.GetEncoding("gb2312").GetBytes(advContentStr)
                    Dim advData(gbkAdv.Length + 1 + 1 + 2 + 1 - 1) As Byte

                    Dim pos As Integer = 0
                    advData(pos) = advType
                    pos += 1

                    advData(pos) = 1
                    pos += 1

                    advData(pos) = EnumTTSBaoLiuBit.均TTS合成播报
                    pos += 1

                    Dim gbkAdvLen() As Byte = ConvertShortToArray(gbkAdv.Length)
                    Array.Copy(gbkAdvLen, 0, advData, pos, gbkAdvLen.Length)
                    pos += gbkAdvLen.Length

                    Array.Copy(gbkAdv, 0, advData, pos, gbkAdv.Length)
                    pos += gbkAdv.Length

                    Dim advPara() As String = advProperty.Split(",")
                    Dim tmpAdvPara(-1) As Byte

                    Dim ttmp As Integer = 0
                    ' Interval and count come from the first two comma-separated values of
                    ' advProperty, e.g. "30,3" gives 30 and 3. CInt on a missing or non-numeric
                    ' value throws, the catch logs it, and nothing is sent.
                    Dim advTmp As Byte() = GetAdvExtinfo(EnumAdvExtProperty.提示信息播放间隔, CInt(advPara(0)))
                    Array.Resize(tmpAdvPara, tmpAdvPara.Length + advTmp.Length)
                    Array.Copy(advTmp, 0, tmpAdvPara, ttmp, advTmp.Length)
                    ttmp += advTmp.Length


                    advTmp = GetAdvExtinfo(EnumAdvExtProperty.提示信息播放次数, CInt(advPara(1)))
                    Array.Resize(tmpAdvPara, tmpAdvPara.Length + advTmp.Length)
                    Array.Copy(advTmp, 0, tmpAdvPara, ttmp, advTmp.Length)


                    ' Appends both 4-byte extensions after the text, so the packet grows by 8
                    ' bytes.
                    Array.Resize(advData, advData.Length + tmpAdvPara.Length)
                    Array.Copy(tmpAdvPara, 0, advData, pos, tmpAdvPara.Length)

                    If Not advData Is Nothing Then
                        BatchSendMsg(EnumGBMsgDefine.文本信息上传, terminalID, advData, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
                    End If
            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendAdvMsgToTerminal")
        End Try
    End Sub
    ''' <summary>
    ''' 信息标志可以保留到明细表中。如果需要保留的话
    ''' </summary>
    ''' <param name="advExtType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAdvExtinfo(ByVal advExtType As EnumAdvExtProperty, ByVal extValue As Integer) As Byte()
        ' Builds one extension item as id, length, value. Priority is 3 bytes with a 1-byte value;
        ' the listed two-byte properties are 4 bytes with a 2-byte value. Example: priority 5
        ' gives id, 01, 05. Any other property type returns just the single id byte.
        Dim advTmp As Byte() = {advExtType}
        Dim pos As Integer = 0
        Select Case advExtType
            Case EnumAdvExtProperty.显示优先级
                Array.Resize(advTmp, 3)
                advTmp(pos) = advExtType
                pos += 1
                advTmp(pos) = 1
                pos += 1
                ' CByte throws OverflowException for values outside 0–255, and this function has
                ' no Try.
                advTmp(pos) = CByte(extValue)
            Case EnumAdvExtProperty.最大播时长, EnumAdvExtProperty.终端行车通知语音播报音量, EnumAdvExtProperty.终端行车通知语音播报语速
                Array.Resize(advTmp, 4)
                advTmp(pos) = advExtType
                pos += 1
                advTmp(pos) = 2
                pos += 1
                Dim advExtByte() As Byte = ConvertShortToArray(extValue)
                Array.Copy(advExtByte, 0, advTmp, pos, advExtByte.Length)
            ' Same 4-byte layout as the group above, with the value from ConvertShortToArray.
            Case EnumAdvExtProperty.存储位置, EnumAdvExtProperty.触发时是否自动播放TTS
                Array.Resize(advTmp, 4)
                advTmp(pos) = advExtType
                pos += 1
                advTmp(pos) = 2
                pos += 1
                Dim advExtByte() As Byte = ConvertShortToArray(extValue)
                Array.Copy(advExtByte, 0, advTmp, pos, advExtByte.Length)
        End Select
        Return advTmp
    End Function
    ''' <summary>
    ''' 终端控制
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CmdTerminalControlUpgrade(ByVal serverIp As String, Optional ByVal tcpPort As UInt16 = Nothing, Optional ByVal udpPort As UInt16 = Nothing, Optional ByVal manuID As String = Nothing, Optional ByVal hdVer As String = Nothing, Optional ByVal firmVer As String = Nothing, Optional ByVal time As UInt16 = 3600, Optional ByVal ftpUserName As String = Nothing, Optional ByVal ftpPass As String = Nothing) As Array
        ' Fills the control object for an upgrade: fixed APN name "CMNET", the server address used
        ' both as URL and as address, ports, versions, connect time limit and FTP credentials. It
        ' is then serialized with the upgrade command code.
        Try
            Dim vc As New ClassGBTerminalControl
            With vc
                .URL地址 = serverIp
                .拨号点名称 = "CMNET"
                .拨号用户名 = Nothing
                .拨号密码 = Nothing
                .地址 = serverIp
                ' A port of 0 stays 0, which is what the optional UInt16 parameters hold when
                ' omitted.
                If tcpPort = 0 Then
                    .TCP端口 = 0
                Else
                    .TCP端口 = tcpPort
                End If
                If udpPort = 0 Then
                    .UDP端口 = 0
                Else
                    .UDP端口 = udpPort
                End If
                .制造商ID = manuID
                .硬件版本 = hdVer
                .固件版本 = firmVer
                If time = 0 Then
                    .连接到指定服务器时限 = 0
                Else
                    .连接到指定服务器时限 = time
                End If

                .FtpUserName = ftpUserName
                .FtpPass = ftpPass

            End With
            Dim arrayUpgrade() As Byte = vc.ToBytes(EnumGBTerminalControlCmd.无线升级)
            Return arrayUpgrade
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalControlUpgrade")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds, but does not send, the connect-to-server control body from the given mode and
    ''' connection settings; the caller sends it.
    ''' </summary>
    Public Function CmdTerminalControlConnectToServer(ByVal serverMode As ClassGBTerminalControl.连接控制Enum, Optional ByVal pwd As String = Nothing, Optional ByVal apn As String = Nothing, Optional ByVal dialName As String = Nothing, Optional ByVal dialPwd As String = Nothing, Optional ByVal serverIp As String = Nothing, Optional ByVal tcpPort As UInt16 = Nothing, Optional ByVal udpPort As UInt16 = Nothing, Optional ByVal time As UInt16 = Nothing) As Array
        Try
            Dim vc As New ClassGBTerminalControl
            With vc
                .连接控制 = serverMode
                .监控平台鉴权码 = pwd
                .拨号点名称 = apn
                .拨号密码 = dialPwd
                .拨号用户名 = dialName
                .地址 = serverIp
                .TCP端口 = tcpPort
                .UDP端口 = udpPort
                .连接到指定服务器时限 = time
            End With
            Dim arrayUpgrade() As Byte = vc.ToBytes(EnumGBTerminalControlCmd.控制终端连接指定服务器)
            Return arrayUpgrade
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTerminalControlConnectToServer")
        End Try
        Return Nothing
    End Function
    Public Function CmdConnectToServer() As Array
        ' Body is the command byte followed by the GBK text of the numeric link-control value and
        ' a ';'.
        Dim b As String = CType((EnumLinkControl.正常跟踪状态), Byte) & ";"
        Dim bd() As Byte = System.Text.Encoding.GetEncoding("GBK").GetBytes(b)
        ' sendarray(bd.Length) declares bd.Length + 1 bytes: one command byte plus the text.
        Dim sendarray(bd.Length) As Byte
        Dim pos As Integer = 0
        sendarray(pos) = EnumGBTerminalControlCmd.控制终端连接指定服务器
        pos += 1
        Array.Copy(bd, 0, sendarray, pos, bd.Length)
        Return sendarray
    End Function
    Public Sub CmdTelePhoneBookSet(ByVal tPBS As ClassTelePhoneBookSet, ByVal terminalID As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte)
        Try
            Dim body() As Byte = tPBS.ToBytes()
            ' Delivered through the terminal manager. A Nothing body is logged and nothing is
            ' sent.
            If Not body Is Nothing Then
                tm.SendMsgToTerminal(EnumGBMsgDefine.设置电话本, terminalID, body, crcList)
            Else
                My.Application.Log.WriteEntry("EnumGBMsgDefine.设置电话本 is nothing")
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTelePhoneBookSet")
        End Try
    End Sub
    Public Sub CmdTelephoneCallBack(ByVal terminalID As String, ByVal callType As ClassTelephoneCallBack.CallType, ByVal phoneNum As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Numbers longer than 20 characters are cut to their first 20.
            If phoneNum.Length > 20 Then
                phoneNum = Left(phoneNum, 20)
            End If
            ' The buffer holds one byte for the call type plus one per character of the number.
            Dim msg(0 + phoneNum.Length - 1 + 1) As Byte
            Dim startPos As Integer = 0
            msg(startPos) = callType
            startPos += 1
            Dim tmpPhoneNum() As Byte = ConvertStringToArray(phoneNum)
            Array.Copy(tmpPhoneNum, 0, msg, startPos, tmpPhoneNum.Length)
            startPos += tmpPhoneNum.Length
            ' Sent with an ack after the call type and the number bytes.
            BatchSendMsg(EnumGBMsgDefine.电话回拨, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTelephoneCallBack")
        End Try
    End Sub
#End Region


#Region "终端参数设置"


#Region "终端控制命令"
    '终端控制首先需要组合成控制命令
    Private Function CmdNormal(ByVal cmd As EnumGBTerminalControlCmd) As Array
        Try
            Dim b() As Byte
            ' The control body is the single command byte; ReDim Preserve on an unset array just
            ' allocates one element.
            ReDim Preserve b(0)
            b(0) = CType(cmd, Byte)
            Return b
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdNormal")
        End Try
        Return Nothing
    End Function

#End Region

#Region "查询参数"
    Public Sub CmdSendTerminalParameterQuery(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' The body comes from the parameter manager for this terminal, using this class's
            ' crcList.
            BatchSendMsg(EnumGBMsgDefine.查询终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalParameterQuery")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoParameterQuery(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Same body builder as the parameter query, sent under the AV-property query message
            ' ID.
            BatchSendMsg(EnumGBMsgDefine.查询终端音视频属性, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalParameterQuery")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoTransRequest(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal realTransReq As ClassGBAVRealTransReq)
        Try
            ' The body is serialized by the request object.
            BatchSendMsg(EnumGBMsgDefine.远程视频请求, terminalID, realTransReq.ToBytes(), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoTransRequest")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoPlaybackReq(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal playbackReq As ClassGBVideoRecordPlaybackReq)
        Try
            ' The body is serialized by the playback request object.
            BatchSendMsg(EnumGBMsgDefine.远程视频回放请求, terminalID, playbackReq.ToBytes(), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPlaybackReq")
        End Try
    End Sub
    Public Sub CmdSendTerminalVideoPlaybackControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal channelId As EnumGBAVLogicalChannelID, ByVal playControl As EnumGBVideoPlayBackControl, ByVal playSpeed As EnumGBVideoPlaySpeed, ByVal playPosition As Date)
        Try
            ' 9-byte body: channel, control, speed, then the BCD position time.
            Dim msg(8) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = channelId
            startpos += 1
            msg(startpos) = playControl
            startpos += 1
            msg(startpos) = playSpeed
            startpos += 1

            Dim posBcd() As Byte = ConvertDateToBcd(playPosition)
            Array.Copy(posBcd, 0, msg, startpos, posBcd.Length)
            BatchSendMsg(EnumGBMsgDefine.远程视频回放控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPlaybackControl")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoFtpControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal ackSerialNo As UInt16, ByVal uploadControl As EnumGBAVFTPUploadControl)
        Try
            ' 3-byte body: the 2-byte serial of the upload being controlled, then the control
            ' code.
            Dim msg(2) As Byte
            Dim seriano() As Byte = ConvertShortToArray(ackSerialNo)
            Dim startpos As Integer = 0
            Array.Copy(seriano, 0, msg, startpos, seriano.Length)
            startpos += seriano.Length
            msg(startpos) = uploadControl
            BatchSendMsg(EnumGBMsgDefine.文件上传控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoFtpControl")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoPTZRotate(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal direction As EnumGBAVPTZDirection, ByVal speed As Byte)
        Try
            ' 3-byte body: channel, direction, speed.
            Dim msg(2) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = direction
            startpos += 1
            msg(startpos) = speed
            BatchSendMsg(EnumGBMsgDefine.云台旋转, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZRotate")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoPTZFocusControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal focus As EnumGBAVPTZFocusControl)
        Try
            ' 2-byte body: channel and focus setting. The iris, wiper, IR and zoom commands below
            ' use the same two-byte form.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = focus
            BatchSendMsg(EnumGBMsgDefine.云台调焦控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZFocusControl")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoPTZIRISControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal focus As EnumGBAVPTZFocusControl)
        Try
            ' 2-byte body: channel and iris setting.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = focus
            BatchSendMsg(EnumGBMsgDefine.云台光圈控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZIRISControl")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoPTZRainFreshControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal isEnable As EnumIsEnabled)
        Try
            ' 2-byte body: channel and enable flag.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = isEnable
            BatchSendMsg(EnumGBMsgDefine.云台雨刷控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZRainFreshControl")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoPTZIRLightControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal isEnable As EnumIsEnabled)
        Try
            ' 2-byte body: channel and enable flag.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = isEnable
            BatchSendMsg(EnumGBMsgDefine.红外补光控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZIRLightControl")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoPTZZoomControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal isEnable As EnumGBAVPTZFocusControl)
        Try
            ' 2-byte body: channel and zoom setting.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = isEnable
            BatchSendMsg(EnumGBMsgDefine.云台变倍控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoPTZZoomControl")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoFtpFileReq(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal ftpUpload As ClassGBAVFtpUpload)
        Try
            ' The body is serialized by the FTP upload object.
            BatchSendMsg(EnumGBMsgDefine.FTP上传音视频资源, terminalID, ftpUpload.ToBytes, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoFtpFileReq")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoControl(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal controlCode As EnumGBVideoControlCode, ByVal closeAVType As EnumGBVideoCloseAVType, ByVal switchCodeStreamType As EnumGBVideoCodeStreamType)
        Try
            ' 4-byte body: channel, control code, close type, stream type.
            Dim msg(3) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = controlCode
            startpos += 1
            msg(startpos) = closeAVType
            startpos += 1
            msg(startpos) = switchCodeStreamType
            BatchSendMsg(EnumGBMsgDefine.音视频生成控制, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoControl")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoResourceListQuery(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal resourceListBasic As ClassGBVideoResourcesListFormatReq)
        Try
            ' The query body is serialized by the resource-list request object.
            Dim msg() As Byte = resourceListBasic.ToBytes()
            BatchSendMsg(EnumGBMsgDefine.查询资源列表, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoResourceListQuery")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoTransitStatusMsg(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal logicalChannelID As EnumGBAVLogicalChannelID, ByVal loseRate As Byte)
        Try
            ' 2-byte body: channel and loss rate.
            Dim msg(1) As Byte
            Dim startpos As Integer = 0
            msg(startpos) = logicalChannelID
            startpos += 1
            msg(startpos) = loseRate
            startpos += 1
            BatchSendMsg(EnumGBMsgDefine.音视频实时传输状态通知, terminalID, msg, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoTransitStatusMsg")
        End Try
    End Sub
    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal specialAlert As ClassGBVideoTerminalSleepWakeModeSet)
        Try
            ' Each parameter-set overload adds one parameter object to the manager, then sends the
            ' body the manager builds for this terminal after the addition.
            tm.AddParameter(specialAlert)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal specialAlert As ClassGBVideoAnalysisAlertSet)
        Try
            ' Adds the analysis-alert parameter, then sends the manager's body.
            tm.AddParameter(specialAlert)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal specialAlert As ClassGBVideoAlert)
        Try
            ' Adds the video-alert parameter, then sends the manager's body.
            tm.AddParameter(specialAlert)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal specialAlert As ClassGBSpecialAlertRecordParameterSet)
        Try
            ' Adds the special-alert recording parameter, then sends the manager's body.
            tm.AddParameter(specialAlert)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal videoParaSet As ClassGBVideoParameterSetSingle)
        Try
            ' Adds the single video parameter, then sends the manager's body.
            tm.AddParameter(videoParaSet)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub

    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal videoParaSet As ClassGBVideoParameterSet)
        Try
            ' Adds the video parameter set, then sends the manager's body.
            tm.AddParameter(videoParaSet)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub


    Public Sub CmdSendTerminalVideoParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal avChannelList As ClassGBAVChnanelList)
        Try
            ' Adds the channel list, then sends the manager's body.
            tm.AddParameter(avChannelList)
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVideoParameterSet")
        End Try
    End Sub

    ''' <summary>
    ''' 发送参数设置命令
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="itcp"></param>
    ''' <param name="tm"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdSendTerminalParameterSet(ByVal terminalID As String, ByVal itcp As TITCP, ByVal tm As ClassGBTerminalParameterManager, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            ' Sends the manager's current parameter body for this terminal without adding
            ' anything.
            BatchSendMsg(EnumGBMsgDefine.设置终端参数, terminalID, tm.GetTerminalParameterForSend(terminalID, crcList), itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalParameterSet")
        End Try
    End Sub


#Region "语音相关设置"
    ''' <summary>
    ''' 语音参数查询
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="udpServer"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub CmdSendTerminalVoiceParaQuery(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer)
        Try
            Dim bt(0) As Byte
            ' Intercom commands share the message ID 对讲协议下发 and put a sub-command in the first
            ' byte; this query is that byte alone.
            Array.Resize(bt, 1)
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.对讲参数查询
            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVoiceParaQuery")
        End Try
    End Sub
    Public Sub CmdSendTerminalVoiceOpenClose(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal oc As EnumVoiceOpenCloseMode)
        Try
            ' 2 bytes: sub-command and open/close mode.
            Dim bt(1) As Byte
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.打开关闭对讲
            startPos += 1
            bt(startPos) = oc
            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVoiceOpenClose")
        End Try
    End Sub
    Public Sub CmdSendTerminalVoiceModifyChannelid(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal channelId As Byte)
        Try
            Dim bt(0) As Byte
            ' 2 bytes: sub-command and new channel number.
            Array.Resize(bt, 2)
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.修改频道号
            startPos += 1
            bt(startPos) = channelId
            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVoiceModifyChannelid")
        End Try
    End Sub
    Public Sub CmdSendTerminalVoiceModifyIp(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal voiceIp As String, ByVal voicePort As UInt16)
        Try
            Dim bt(0) As Byte
            voiceIp = Trim(voiceIp)
            ' Size is 1 sub-command + 1 length + IP characters + 2 port bytes, so a 9-character
            ' host gives 13 bytes. Trimming first keeps padding spaces out of the length.
            Dim tmpSize As Integer = 1 + 1 + voiceIp.Length + 2
            Array.Resize(bt, tmpSize)
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.修改IPport
            startPos += 1

            ' One length byte, so more than 255 characters overflows and is logged.
            bt(startPos) = voiceIp.Length
            startPos += 1

            ' ASCII produces one byte per character, matching the size computed above.
            Dim tmpVoiceIp() As Byte = System.Text.Encoding.ASCII.GetBytes(voiceIp)
            Array.Copy(tmpVoiceIp, 0, bt, startPos, tmpVoiceIp.Length)
            startPos += tmpVoiceIp.Length

            Dim tmpVoicePort() As Byte = ConvertShortToArray(voicePort)
            Array.Copy(tmpVoicePort, 0, bt, startPos, tmpVoicePort.Length)
            startPos += tmpVoicePort.Length

            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVoiceModifyIp")
        End Try
    End Sub

    Public Sub CmdSendTerminalVoiceChannelLock(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal isLockIt As Boolean)
        Try
            Dim bt(0) As Byte
            Array.Resize(bt, 2)
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.锁定频道   '最后一个字节是锁死的状态
            startPos += 1
            ' 1 locks the channel, 0 unlocks it.
            bt(startPos) = IIf(isLockIt, 1, 0)
            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalVoiceChannelLock")
        End Try
    End Sub

    Public Sub CmdSendTerminalModifyVoiceListenChannel(ByVal terminalID As String, ByVal itcp As TITCP, ByVal udpServer As ClassUdpServer, ByVal ip As String, ByVal port As Integer, ByVal channelId As Byte)
        Try
            Dim bt(0) As Byte
            ' 2 bytes: sub-command and the channel to listen on.
            Array.Resize(bt, 2)
            Dim startPos As Integer = 0
            bt(startPos) = EnumVoiceSubCmd.监听频道
            startPos += 1
            bt(startPos) = channelId
            BatchSendMsg(EnumGBMsgDefine.对讲协议下发, terminalID, bt, itcp, EnumGBIsNeedAck.需要确认, udpServer, ip, port)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdSendTerminalModifyVoiceListenChannel")
        End Try
    End Sub

#End Region
#End Region
#End Region

End Class
End Namespace
