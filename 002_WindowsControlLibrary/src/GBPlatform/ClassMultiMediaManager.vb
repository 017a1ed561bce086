' Reassembles multimedia uploads that terminals send as numbered sub-packets, and reports progress
' through events. ClassMultiMediaManager keeps one ClassGBMultiMediaData per terminal SIM card in
' multiMediaDataList. Sub-packet 1 creates or replaces that entry by parsing the header, later
' sub-packets append their bodies, and a completed set is sorted, announced and removed. When the
' packet numbered as the last one arrives while pieces are still absent, it raises a resend
' request instead, listing the missing numbers after the 4-byte multimedia ID. Unsplit messages
' are parsed once and dispatched by message ID, and the remaining classes build the 12-byte
' capture command and parse a search reply.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassMultiMediaManager
    ''' <summary>
    ''' Holds at most one in-progress upload per SIM card, because sub-packet 1 overwrites any
    ''' existing entry for the same terminal that IsContainsTerminal finds.
    ''' </summary>
    Private multiMediaDataList As List(Of ClassGBMultiMediaData) = New List(Of ClassGBMultiMediaData)
    ''' <summary>
    ''' Raised once per completed upload, after its pieces are sorted by sub-packet number; the
    ''' sender argument is the body of the packet that completed it.
    ''' </summary>
    Public Event recEntirePacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData)
    ''' <summary>
    ''' Raised for each newly stored split piece and for unsplit text uploads, with the piece just
    ''' stored and the entry it belongs to.
    ''' </summary>
    Public Event recPhotoDataPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaBasic, _
                                    ByVal mc As ClassGBMsgContent, ByVal gpsData As ClassGBBasicPositionInfo, ByVal p4 As ClassGBMultiMediaData)
    Public Event recMsgPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData, _
                                    ByVal mc As ClassGBMsgContent)
    ''' <summary>
    ''' The sender and resendArray carry the same array: 4 ID bytes, followed, when pieces are
    ''' missing, by a count byte and two bytes per missing number.
    ''' </summary>
    Public Event recNeedResendPacket(ByVal o As Object, ByVal mmd As ClassGBMultiMediaData, ByVal resendArray As System.Array)
    Public Sub New()
        Try
            
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMultiMediaManager_New")
        End Try
    End Sub
    ''' <summary>
    ''' Entry point for every multimedia upload body together with its decoded message header mc;
    ''' exceptions are logged with the body in hex and never propagate to the caller.
    ''' </summary>
    Sub BatchMuitmediaDataUpload(ByVal body() As Byte, ByVal mc As ClassGBMsgContent, ByVal _is24bitLoadOn As Boolean)
        Try
            Dim mmbRet As ClassGBMultiMediaBasic
            Dim index As Integer
            If (mc.IsSplit <> 0) Then '如果是拆分包 
                ' Only sub-packet 1 carries the header with ID, type, channel and the 28-byte
                ' position block, so a new serial-1 packet restarts collection for that terminal
                ' and discards any unfinished set.
                If mc.SubPacketSerialNo = 1 Then '如果是第一包
                    Dim mmd As New ClassGBMultiMediaData(mc.SimCard, mc.SubPacketTotal)
                    mmbRet = mmd.FromBytesHeader(body, 1, mc, _is24bitLoadOn)
                    index = IsContainsTerminal(mc.SimCard)
                    If index = -1 Then
                        multiMediaDataList.Add(mmd)
                    Else
                        multiMediaDataList(index) = mmd
                    End If
                    RaiseEvent recPhotoDataPacket(body, mmbRet, mc, mmd.GpsData, mmd)
                Else ' 不是第一包
                    index = IsContainsTerminal(mc.SimCard)
                    If index = -1 Then
                        ' Pieces that arrive before sub-packet 1, or after the entry was removed
                        ' on completion, have nowhere to go and are dropped.
                        Exit Sub '如果容器中不存在此终端，抛弃此包
                    End If
                    mmbRet = multiMediaDataList(index).FromBytesData(body, mc.SubPacketSerialNo)
                    ' Nothing means a duplicate sub-packet number or a failed store, and no event
                    ' is raised for it.
                    If mmbRet Is Nothing Then
                        My.Application.Log.WriteEntry("mmb is nothing" + BitConverter.ToString(body))
                        Exit Sub
                    End If
                    RaiseEvent recPhotoDataPacket(body, mmbRet, mc, multiMediaDataList(index).GpsData, multiMediaDataList(index))
                    If multiMediaDataList(index).IsComplete Then '是最后一包
                        ' Pieces can arrive out of order, so they are sorted before the whole set
                        ' is handed out.
                        multiMediaDataList(index).MultiMediaDataList.Sort(Function(a As ClassGBMultiMediaBasic, b As ClassGBMultiMediaBasic) _
                                                        a.SubPackNo.CompareTo(b.SubPackNo)) 'Sort
                        RaiseEvent recEntirePacket(body, multiMediaDataList(index)) '整包回发
                        Dim entireData As ClassGBMultiMediaData = multiMediaDataList(index)
                        ' Removal comes after the event so handlers still see the entry; any later
                        ' sub-packet for this terminal then finds no entry and is dropped.
                        multiMediaDataList.RemoveAt(index) '删除容器中对应数据
                        ' A 4-byte packet holding only the ID, with no count byte, signals that
                        ' nothing needs resending.
                        Dim resendPacket(3) As Byte
                        Dim idarray() As Byte = ConvertInt32ToArray(entireData.ID)
                        Array.Copy(idarray, 0, resendPacket, 0, 4)
                        RaiseEvent recNeedResendPacket(resendPacket, entireData, resendPacket) '需重传包回发,重传数组为空
                    Else
                        ' The packet numbered as the last one triggers a gap check. For example,
                        ' with total 5 and pieces 1, 2 and 5 held, BuildResend requests 3 and 4.
                        If mc.SubPacketTotal = mc.SubPacketSerialNo Then
                            BuildResend(multiMediaDataList(index), mc)
                        End If
                    End If

                End If
            Else '如果是非拆分包 终端单次忽略发
                ' Unsplit messages are parsed as a single sub-packet 1 and are never kept in
                ' multiMediaDataList.
                Dim mmd As New ClassGBMultiMediaData(mc.SimCard, mc.SubPacketTotal)
                Dim header As ClassGBMultiMediaBasic
                header = mmd.FromBytesHeader(body, 1, mc, _is24bitLoadOn)
                If header Is Nothing Then
                    Exit Sub
                End If
                ' Event information uploads go to recMsgPacket. For data uploads only the text
                ' type raises an event here; the other media types raise none.
                Select Case mc.MsgID
                    Case EnumGBMsgDefine.多媒体事件信息上传
                        RaiseEvent recMsgPacket(body, mmd, mc)
                    Case EnumGBMsgDefine.多媒体数据上传
                        Select Case mmd.MultiMediaType
                            Case EnumMultiMediaType.文字
                                RaiseEvent recPhotoDataPacket(body, header, mc, mmd.GpsData, mmd)
                            Case EnumMultiMediaType.图片
                            Case EnumMultiMediaType.音频
                            Case EnumMultiMediaType.视频
                            Case Else

                        End Select

                    Case Else

                End Select

            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchMuitmediaDataUpload:" + BitConverter.ToString(body) + " " + ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Prefixes the list from GetResendList with the 4 ID bytes, so two missing numbers give 1+4=5
    ''' list bytes and a 9-byte packet. If the list could not be built, no event is raised.
    ''' </summary>
    Sub BuildResend(ByVal mmdList As ClassGBMultiMediaData, ByVal mc As ClassGBMsgContent)
        Try
            Dim arr As Byte() = Nothing
            arr = GetResendList(mmdList.MultiMediaDataList, mmdList.TotalPackCount)
            If arr IsNot Nothing Then
                Dim resendPacket As Byte()
                ReDim resendPacket(arr.Length - 1 + 4)
                Dim idarray() As Byte = ConvertInt32ToArray(mmdList.ID)
                Array.Copy(idarray, 0, resendPacket, 0, 4)
                Array.Copy(arr, 0, resendPacket, 4, arr.Length)
                RaiseEvent recNeedResendPacket(resendPacket, mmdList, resendPacket)
            End If


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BuildResend")
        End Try
    End Sub
    ''' <summary>
    ''' Sorts the stored pieces in place and collects their numbers for the gap search. Gaps are
    ''' found only below the highest number held, so missing trailing pieces are not listed.
    ''' </summary>
    Function GetResendList(ByVal dl As List(Of ClassGBMultiMediaBasic), ByVal total As Integer) As Array
        Try
            If dl.Count > 0 Then
                dl.Sort(Function(a As ClassGBMultiMediaBasic, b As ClassGBMultiMediaBasic) _
                   a.SubPackNo.CompareTo(b.SubPackNo)) 'Sort
            End If
            Dim ushortList As New List(Of UInt16) '包号明细以 UINT16列表形式返回
            For Each mmd As ClassGBMultiMediaBasic In dl
                ushortList.Add(mmd.SubPackNo)
            Next
            Dim pnList As List(Of UInt16) = GetResendList(ushortList)
            Dim resend(0) As Byte '周期内未发回重传命令，以1字节0表示没有重发消息
            ' The size is one count byte plus two per number, so three missing numbers give 7
            ' bytes.
            Array.Resize(resend, pnList.Count * 2 + 1)
            resend(0) = pnList.Count
            For i As Integer = 0 To pnList.Count - 1 '从数组第1位开始算第1个包号
                ' Each number occupies two bytes starting at offset 1, in whatever byte order
                ' ConvertShortToArray produces.
                Dim bos() As Byte = ConvertShortToArray(pnList(i))
                Array.Copy(bos, 0, resend, i * 2 + 1, bos.Length)
            Next
            Return resend
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetResendList")

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists every number t lacks from 1 up to, but not including, the largest in t; t is sorted in
    ''' place. For {1,2,5} the loop checks 1 to 4 and returns {3,4}. An empty t throws on t(t.Count
    ''' - 1), which the calling overload catches.
    ''' </summary>
    Function GetResendList(ByVal t As List(Of UInt16)) As List(Of UInt16)
        Dim i As UInt16 = 1 '包号从1开始
        t.Sort(Function(a As UInt16, b As UInt16) a.CompareTo(b))
        Dim ulList As New List(Of UInt16)
        While (i < t(t.Count - 1))
            If Not t.Contains(i) Then ulList.Add(i)
            i += 1
        End While
        Return ulList

    End Function
    ''' <summary>
    ''' Linear search by SIM card that returns the list index, or -1 when no entry matches.
    ''' </summary>
    Private Function IsContainsTerminal(ByVal terminalID As String) As Integer
        Try
            For index As Integer = 0 To multiMediaDataList.Count - 1
                If multiMediaDataList(index) IsNot Nothing Then
                    With multiMediaDataList(index)
                        If .MyTerminalid = terminalID Then Return index
                    End With
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsContainsTerminal")
        End Try
        Return -1
    End Function
End Class
''' <summary>
''' One multimedia upload being assembled: the header fields from sub-packet 1 plus the stored
''' pieces in MultiMediaDataList.
''' </summary>
Public Class ClassGBMultiMediaData
    Sub New(ByVal tid As String, ByVal tpc As UInt16)
        Try
            IsComplete = False
            With Me
                .MyTerminalid = tid
                .TotalPackCount = tpc
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBMultiMediaData_New")
        End Try
    End Sub
    Public Property IsComplete As Boolean
    Public Property MyTerminalid As String
    Public Property TotalPackCount As UInt16 '媒体数据分包总数

    ''' <summary>
    ''' Returns the 1-based position of the piece numbered pn, or -1; callers only test for -1.
    ''' </summary>
    Function IsContainsSubPackNo(ByVal pn As Integer) As Integer
        Try
            Dim c As Integer = 1
            For Each mmb As ClassGBMultiMediaBasic In MultiMediaDataList
                If mmb.SubPackNo = pn Then ' 如果找到相应包号数据，返回
                    Return c
                End If
                c += 1
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsContainsSubPackNo")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Later sub-packets carry no header, so the whole body is stored as the piece. The upload is
    ''' complete when the count of distinct stored numbers equals TotalPackCount; duplicates are not
    ''' added but still recheck that.
    ''' </summary>
    Function FromBytesData(ByVal body() As Byte, ByVal subPackNo As UInt16) As ClassGBMultiMediaBasic
        Try

            UpdateDate = Now()
            Dim csd As Integer = IsContainsSubPackNo(subPackNo)
            If csd = -1 Then
                Dim mbd As New ClassGBMultiMediaBasic
                mbd.SubPackNo = subPackNo
                mbd.MultiMediaData = body
                MultiMediaDataList.Add(mbd)
                If MultiMediaDataList.Count = TotalPackCount Then
                    IsComplete = True
                End If
                Return mbd
            Else '重复的数据包丢弃
                If MultiMediaDataList.Count = TotalPackCount Then
                    IsComplete = True
                End If
                Return Nothing
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FromBytesData")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses the header of sub-packet 1: a 4-byte ID at offset 0, then one byte each for type,
    ''' encoding, event code and channel at offsets 4 to 7.
    ''' </summary>
    Function FromBytesHeader(ByVal body() As Byte, ByVal subPackNo As UInt16, _
                             ByVal mc As ClassGBMsgContent, ByVal is24bitLoadOn As Boolean) As ClassGBMultiMediaBasic
        Try

            Dim i As Integer = 0
            ID = GetDWordFromByte(body, i)
            i += 4
            MultiMediaType = body(i)
            i += 1
            MultiMediaEncodeType = body(i)
            i += 1
            ActionType = body(i)
            i += 1
            ChannelID = body(i)
            i += 1
            Dim gps(27) As Byte
            Dim dataPart() As Byte = {}
            ' For a 100-byte body, bytes 8 to 35 become the position block and the remaining 64
            ' bytes the data. A body of exactly 8 bytes leaves gps zeroed and dataPart empty; a
            ' body of 9 to 35 bytes makes the copy throw, and the method returns Nothing.
            If body.Length > i Then
                Array.Copy(body, 8, gps, 0, gps.Length)
                ' The data runs from offset 36 to the end of the body.
                Array.Resize(dataPart, body.Length - gps.Length - 8)
                Array.Copy(body, 8 + gps.Length, dataPart, 0, dataPart.Length)

            End If
            UpdateDate = Now()
            GpsData.FromBytes(gps, mc.SimCard, is24bitLoadOn)
            ' TotalPackCount is reset from this message's header, overriding the value given to
            ' the constructor.
            TotalPackCount = mc.SubPacketTotal
            MsgContent = mc
            Dim csd As Integer = IsContainsSubPackNo(subPackNo)
            If csd = -1 Then
                Dim mbd As New ClassGBMultiMediaBasic
                mbd.SubPackNo = subPackNo
                mbd.MultiMediaData = dataPart
                MultiMediaDataList.Add(mbd)
                If MultiMediaDataList.Count = TotalPackCount Then
                    IsComplete = True
                End If
                Return mbd
            Else '重复的数据包丢弃
                If MultiMediaDataList.Count = TotalPackCount Then
                    IsComplete = True
                End If
                Return Nothing
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMultiMediaUpLoadDataFromBytes:" _
                                               + String.Format("body:{0},subPackNo:{1}", BitConverter.ToString(body), subPackNo))
        End Try
        Return Nothing
    End Function

    Public Property MsgContent As New ClassGBMsgContent '数据消息体
    Public Property MultiMediaDataList As New List(Of ClassGBMultiMediaBasic) '媒体数据队列
    ''' <summary>
    ''' Joins the pieces in sub-packet order into one array, so pieces of 3 and 2 bytes give 5. An
    ''' empty list gives an empty array, and any exception gives Nothing without logging.
    ''' </summary>
    Function GetMMData() As Array
        Try

            MultiMediaDataList.Sort(Function(a As ClassGBMultiMediaBasic, b As ClassGBMultiMediaBasic) _
                a.SubPackNo.CompareTo(b.SubPackNo)) 'Sort
            ' The one-element array is shrunk to zero length so the concatenation starts empty.
            Dim ms(0) As Byte
            Array.Resize(ms, 0)
            For Each mmb As ClassGBMultiMediaBasic In MultiMediaDataList
                Dim ba() As Byte = mmb.MultiMediaData
                Dim currentLength As Integer = ms.Length
                Array.Resize(ms, (ba.Length + currentLength))
                Array.Copy(ba, 0, ms, currentLength, ba.Length)

            Next
            Return ms
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Property UpdateDate As Date ' 最后一次数据包上传时间
    Public Property GpsData As New ClassGBBasicPositionInfo
    Public Property ChannelID As Byte
    Public Property ActionType As EnumGBMutiMediaEventCode
    Public Property MultiMediaEncodeType As EnumGBMultiMediaFormatCode
    Public Property MultiMediaType As EnumMultiMediaType
    Public Property ID As Integer
    ''' <summary>
    ''' Enum members are shown by name; a value with no named member shows as an empty field.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return String.Format("多媒体数据ID:{0}，多媒体类型：{1}，多媒体格式编码：{2}，事件项编码：{3}，通道ID:{4}", _
                                 .ID, System.Enum.GetName(GetType(EnumMultiMediaType), .MultiMediaType), _
                                 System.Enum.GetName(GetType(EnumGBMultiMediaFormatCode), .MultiMediaEncodeType), _
                                 System.Enum.GetName(GetType(EnumGBMutiMediaEventCode), .ActionType), .ChannelID)
        End With
    End Function
End Class
''' <summary>
''' One stored sub-packet: its number and its payload bytes.
''' </summary>
Public Class ClassGBMultiMediaBasic
    Public Property MultiMediaData As Byte()
    Public Property SubPackNo As UInt16
    Function ToStringDetail() As String
        With Me
            Return String.Format("包号：{0},数据：{1}", .SubPackNo, BitConverter.ToString(.MultiMediaData))
        End With
    End Function
End Class
Public Class ClassMultiMediaTakePhoto
    Public Property Chroma As Byte '色度
    Public Property Saturateness As Byte '饱和度
    Public Property Contrast As Byte '对比度
    Public Property Brightness As Byte '亮度
    Public Property Quality As Byte '图像质量
    Public Property Resolution As EnumResolution '分辨率
    Public Property SaveFlag As EnumSaveFlag '存储标志
    Public Property TakeInterval As UInt16 '拍摄间隔/录像时间
    Public Property TakeCmd As UInt16 '拍摄张数/录像时间
    Public Property ChannelID As Byte
    ''' <summary>
    ''' Serializes into a fixed 12-byte layout: the channel at 0, TakeCmd at 1-2, TakeInterval at
    ''' 3-4, then SaveFlag, Resolution, Quality, Brightness, Contrast, Saturateness and Chroma at 5
    ''' to 11.
    ''' </summary>
    Function ToBytes() As Array
        Try
            Dim i As Integer = 0
            Dim ds(11) As Byte
            Dim bs() As Byte
            With Me
                ds(i) = .ChannelID : i += 1
                bs = ConvertShortToArray(.TakeCmd)
                Array.Copy(bs, 0, ds, i, 2) : i += 2
                bs = ConvertShortToArray(.TakeInterval)
                Array.Copy(bs, 0, ds, i, 2) : i += 2
                ds(i) = .SaveFlag : i += 1
                ds(i) = .Resolution : i += 1
                ds(i) = .Quality : i += 1
                ds(i) = .Brightness : i += 1
                ds(i) = .Contrast : i += 1
                ds(i) = .Saturateness : i += 1
                ds(i) = .Chroma
            End With
            Return ds
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMultiMediaBasic_ToBytes")
        End Try
        Return Nothing
    End Function

End Class
Public Class ClassMultiMediaSearchACk
    Public Property SearchList As New List(Of ClassGBMultiMediaSearchAckBasic)
    ''' <summary>
    ''' Counts the entries actually parsed, not the item count carried in the reply.
    ''' </summary>
    Public ReadOnly Property MultiMediaCount As UInt16
        Get
            Return Me.SearchList.Count
        End Get
    End Property
    ''' <summary>
    ''' Reads a 2-byte answer serial number, skips the 2-byte item count, then parses entries until
    ''' the body ends. It returns False on every path, so the outcome is available only through
    ''' SearchList and AckSerialNo.
    ''' </summary>
    Public Function CmdBatchMultiMediaSearchACK(ByVal body() As Byte, ByVal simcard As String, ByVal _is24bitLoadOn As Boolean) As Boolean
        Try
            Dim i As Integer = 0 '计数
            With Me
                .AckSerialNo = GetWordFromByte(body, i) : i += 2 '获取平台要求下发的包流水号
                i += 2 '过掉2字节 多媒体数据总项数 (MultiMediaCount)
                While i < body.Length
                    Dim mmd As New ClassGBMultiMediaSearchAckBasic
                    ' An entry whose FromBytes fails is not added, yet the offset still advances
                    ' by its ToBytes length.
                    If mmd.FromBytes(body, i, simcard, _is24bitLoadOn) Then .SearchList.Add(mmd)
                    i += mmd.ToBytes.Length
                End While
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdBatchMultiMediaSearchACK")
        End Try
        Return False
    End Function
    Public Property AckSerialNo As UInt16 '应答流水号
End Class
End Namespace
