' Splits a received byte stream into framed platform packets, decodes each frame's header and body
' into a MsgContentPlatform, and turns key/value vehicle text into bus or track vehicle records.
' BatchRecEntirePacket finds head/end flag pairs and passes each inner frame to a private
' overload. That overload unescapes the frame, reads a fixed 22-byte header and raises
' RecEntirePacket. Bytes after the last complete frame come back through remainBytes for a later
' call. The two vehicle classes share a base of common fields, fill them with FromBytes from
' semicolon-separated entries, and copy them into ClassVehicleInfo with ToVehicleInfo.
Option Strict On
Imports System.Net.Sockets
Imports ClassLibraryGB
Namespace GBPlatform
''' <summary>
''' Keeps no buffer between calls: each call works only on the array it is given, so a partial frame
''' survives only if the caller passes the returned remainBytes back in.
''' </summary>
Public Class ClassRecMsgUpPlatForm

    '接收到完整数据事件
    Public Event RecEntirePacket(sender As Object, mc As MsgContentPlatform, dataRecSrc As String)
    '收到错误数据事件
    Public Event RecErrorPacket(sender As Object, recBytes As Byte())
    Public Sub New()

    End Sub
    '批量接收通讯信息
    Public Sub BatchRecEntirePacket(recBytes As Byte(), ByRef remainBytes As Byte(), TITCP As TITCP, dataRecSrc As String)
        ' Makes one left-to-right pass over the buffer, cutting out and dispatching each closed
        ' frame as soon as its end flag is seen.
        Try

            ' Index of the latest head flag not yet closed by an end flag; a second head before
            ' any end replaces it, so bytes before the newer head are dropped.
            Dim lastStartFlagIndex As Integer = -1
            ' Index of the last end flag that closed a frame; after the loop it decides where the
            ' leftover bytes start.
            Dim lastEndFlagIndex As Integer = -1
            Dim tmpBytes As Byte()
            Dim entirPackBytes As Byte()
            For i As Integer = 0 To recBytes.Length - 1
                If recBytes(i) = Flag.platHeadFlag Then
                    lastStartFlagIndex = i
                ElseIf lastStartFlagIndex >= 0 AndAlso recBytes(i) = Flag.platEndFlag Then
                    ' The frame copy includes both flags: a head at index 2 and an end at index 7
                    ' give a 6-byte frame.
                    tmpBytes = New Byte(i - lastStartFlagIndex + 1 - 1) {}
                    Array.Copy(recBytes, lastStartFlagIndex, tmpBytes, 0, tmpBytes.Length)
                    lastEndFlagIndex = i
                    ' A frame of three bytes or fewer is not dispatched and the start index is not
                    ' reset, so a later end flag frames again from the same head, even though
                    ' lastEndFlagIndex has already moved.
                    If tmpBytes.Length > 3 Then
                        ' Drops the head and end flag: a 6-byte frame yields the 4 bytes starting
                        ' at offset 1.
                        entirPackBytes = New Byte(tmpBytes.Length - 3 + 1 - 1) {}
                        Array.Copy(tmpBytes, 1, entirPackBytes, 0, entirPackBytes.Length)
                        ' Cleared so the next frame needs a new head flag.
                        lastStartFlagIndex = -1
                        ' Dispatched at once, so RecEntirePacket fires once per decoded frame, in
                        ' buffer order, inside this call.
                        BatchRecEntirePacket(entirPackBytes, TITCP, tmpBytes, dataRecSrc)
                        If recBytes.Length > i Then
                            Dim remainBytes2 As Byte() = New Byte(recBytes.Length - i - 1) {}
                            Array.Copy(recBytes, i, remainBytes2, 0, remainBytes2.Length)
                        End If
                    End If

                End If
            Next
            ' Leftover starts right after the last closing end flag: with 10 bytes and the last
            ' end at index 6, indices 7 to 9 (3 bytes) are returned, including any head and
            ' partial frame there.
            If lastEndFlagIndex <> -1 Then
                '获取出处理过的数据,返回因为不完整等原因未处理的数据
                remainBytes = New Byte(recBytes.Length - lastEndFlagIndex - 1 - 1) {}
                Array.Copy(recBytes, lastEndFlagIndex + 1, remainBytes, 0, remainBytes.Length)
            ElseIf lastStartFlagIndex >= 0 Then
                ' No frame closed but a head was seen, so everything from that head to the end is
                ' kept. If neither flag appeared, remainBytes is not assigned and keeps the value
                ' the caller passed in.
                remainBytes = New Byte(recBytes.Length - lastStartFlagIndex - 1) {}
                Array.Copy(recBytes, lastStartFlagIndex, remainBytes, 0, remainBytes.Length)
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed; remainBytes may then be left unassigned for this
            ' call.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEntirePacket")
        End Try

    End Sub

    ''' <summary>
    ''' tmpBytes is the frame without its flags; entirePacket is the full framed copy, used only as
    ''' the event sender and in the log text.
    ''' </summary>
    Private Sub BatchRecEntirePacket(tmpBytes As Byte(), TITCP As TITCP, entirePacket As Byte(), dataRecSrc As String)
        Try
            ' Unescaping runs only on the inner bytes, after the flags were found, so frame
            ' boundaries are decided on the still-escaped stream.
            tmpBytes = CType(ClassLibraryGB.ModuleUpPlatform.GetUnEscapPF(tmpBytes), Byte())
            ' The last two unescaped bytes are left out of everything parsed below.
            Dim subBytes As Byte() = New Byte(tmpBytes.Length - 2 - 1) {}
            Array.Copy(tmpBytes, 0, subBytes, 0, subBytes.Length)
            Dim i As Integer = 0
            i = 0
            ' Header fields sit at fixed offsets as i advances: length 0–3, serial 4–7, message ID
            ' 8–9, center ID 10–13, version 14–16, encrypt flag 17, key 18–21, so the body starts
            ' at offset 22.
            Dim lenCarryToPlatform As UInt32 = CUInt(ClassLibraryGB.ModulePacket.GetDWordFromByte(subBytes, i))
            i += 4
            Dim serialNo As UInteger = CUInt(ClassLibraryGB.ModulePacket.GetDWordFromByte(subBytes, i))
            i += 4
            Dim msgIDGBUpPlatFormDataType As GBUpPlatFormDataType = CType(ClassLibraryGB.ModulePacket.GetWordFromByte(subBytes, i), GBUpPlatFormDataType)
            i += 2
            Dim centerID As UInteger = CUInt(ClassLibraryGB.ModulePacket.GetDWordFromByte(subBytes, i))
            i += 4

            ' The version is kept as three raw bytes and turned into text by SetVersionFlag.
            Dim ptVersionFlag As Byte() = New Byte(3 - 1) {}
            Array.Copy(subBytes, i, ptVersionFlag, 0, ptVersionFlag.Length)
            i += ptVersionFlag.Length
            Dim encryptFlag As EnumGBIsEncrypt = CType(subBytes(i), EnumGBIsEncrypt)
            i += 1
            Dim encryptKey As UInteger = CUInt(ClassLibraryGB.ModulePacket.GetDWordFromByte(subBytes, i))
            i += 4

            ' The receiver's TITCP replaces the default one that MsgContentPlatform builds for
            ' itself.
            Dim mc As MsgContentPlatform = New MsgContentPlatform()
            mc.TITCP = TITCP
            mc.EnCryptFlag = encryptFlag
            mc.EncryptKey = encryptKey
            mc.MsgID = CType(msgIDGBUpPlatFormDataType, GBUpPlatFormDataType)
            mc.MsgLen = lenCarryToPlatform
            mc.SerialNo = CUInt((serialNo))
            mc.centerID = centerID
            mc.SetVersionFlag(ptVersionFlag)
            ' Reaching here means the whole header was read and i is 22, so the test holds
            ' whenever the header fit; a 22-byte input gives an empty Msgbody and the event still
            ' fires.
            If subBytes.Length >= i Then
                Dim remainBuff As Byte() = New Byte(subBytes.Length - i - 1) {}
                Array.Copy(subBytes, i, remainBuff, 0, remainBuff.Length)
                ' Only the RSA加密 flag value passes the body and the header key to
                ' ModulePublic.encrypt before storing it; any other value keeps the body as
                ' received.
                If mc.EnCryptFlag = EnumGBIsEncrypt.RSA加密 Then
                    ClassLibraryGB.ModulePublic.encrypt(mc.EncryptKey, remainBuff)
                End If
                mc.Msgbody = remainBuff
                ' The sender argument is the framed packet bytes, not this receiver object.
                RaiseEvent RecEntirePacket(entirePacket, mc, dataRecSrc)
            End If

        Catch ex As Exception
            ' A header too short to read, or a failing decode step, ends here: no event is raised
            ' for that frame and the framed bytes are logged in hex.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchEntirePacket2" & BitConverter.ToString(entirePacket))
        End Try
    End Sub
    ''' <summary>
    ''' Head and end are the frame delimiters compared with each received byte in
    ''' BatchRecEntirePacket.
    ''' </summary>
    Public Enum Flag As Integer
        platHeadFlag = &H5B
        platEndFlag = &H5D
        platHeadReplaceFlag = &H5A
        platEndReplaceFlag = &H5E
    End Enum
End Class
''' <summary>
''' Built by the receiver from one decoded frame; the receiver does not set SubPacketTotal or
''' SubPacketSerialNo.
''' </summary>
Public Class MsgContentPlatform
    '发送源头
    Public Property TITCP As New TITCP("MsgContentPlatform")
    Public Property MsgID As GBUpPlatFormDataType
    Public Property EncryptKey As UInteger
    Public Property EnCryptFlag As EnumGBIsEncrypt
    '报文总长度
    Public Property MsgLen As UInt32
    ''' <summary>
    ''' 报文的子包数= 报文的字节总数/1024 + 1(如果有余数的话)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SubPacketTotal As UInt16
    '子包序列号
    Public Property SubPacketSerialNo As UInt16
    '中心ID,第一个交易平台4个字节
    Public Property centerID As UInt32
    '交易平台的流水号4个字节
    Public Property SerialNo As UInt32
    '报文内容
    Public Property Msgbody As Array
    ''' <summary>
    ''' Has no setter; it changes only through SetVersionFlag writing the backing field, and it
    ''' stays Nothing until that runs.
    ''' </summary>
    Public ReadOnly Property VersionFlag As String
    Public Sub SetVersionFlag(vfArray As Byte())
        ' Needs at least three bytes: {1, 2, 15} becomes "V1.2.15".
        _VersionFlag = String.Format("V{0}.{1}.{2}", vfArray(0), vfArray(1), vfArray(2))
    End Sub
    ''' <summary>
    ''' Reverses SetVersionFlag, so "V1.2.15" gives bytes 1, 2, 15. Throws if the version was never
    ''' set, has fewer than three dot-separated parts, or a part does not convert to a byte; parts
    ''' after the third are ignored.
    ''' </summary>
    Public Function GetVersionFlag() As Array
        Dim verTmpstr As String = _VersionFlag
        ' Removes every "V" in the string, not only a leading one.
        verTmpstr = verTmpstr.Replace("V", "")
        Dim verequence As String() = verTmpstr.Split("."c)
        Dim ver(2) As Byte
        Dim i As Integer = 0
        ver(i) = CByte(verequence(i))
        i += 1
        ver(i) = CByte(verequence(i))
        i += 1
        ver(i) = CByte(verequence(i))
        Return ver
    End Function
    ''' <summary>
    ''' Same parsing applied to any given string, without reading this instance's version.
    ''' </summary>
    Public Function GetVersionFlag(ver As String) As Array
        Dim verTmpstr As String = ver
        verTmpstr = verTmpstr.Replace("V", "")
        Dim verequence As String() = verTmpstr.Split("."c)
        Dim retVer(2) As Byte
        Dim i As Integer = 0
        retVer(i) = CByte(verequence(i))
        i += 1
        retVer(i) = CByte(verequence(i))
        i += 1
        retVer(i) = CByte(verequence(i))
        Return retVer
    End Function
End Class
'反控对象编号
'车辆信息查询应答：
'            0x00 经营权到期提醒
'            0x01 VIN号
'            0x02 driver_vin
'            0x03 trailer_vin
'            0x04 vehicle_Nationality
'            0x05 Vehicle_Type
'            0x06 RTPN
'            0x07 OWERS——NAME
'            0x08 Owers_orig_id
'            0x09 Owers_tel
'            0x0A RTOLN
'            0x0B vehicle_mode
'            0x0C Vehicle_Color
'            0x0D Vehicle_Orig_ID
'            0x0E Driver_Info（以“：”分隔，可为多司机）
'            0x0F Guards_Info（以“：”分隔，可为多押运员）
'            0x10 Approve_Tonnage
'            0x11 dg_type
'            0x12 cargo_name
'            0x13 cargo_tonnage
'            0x14 origin
'            0x15 destination
'            0x16 tssl     （UTC）时间格式

Public Class ClassGBPlatformVehicleStateInfoBasic

    ''' <summary>
    ''' 目的地
    ''' </summary>
    Public Property Destination As String
    ''' <summary>
    ''' 始发地
    ''' </summary>
    Public Property Origin As String

    ''' <summary>
    ''' 核定吨位
    ''' </summary>
    Public Property approved_Tonnage As String
    ''' <summary>
    ''' 驾驶员信息,多个用“：”隔开
    ''' </summary>
    ''' <remarks>见《驾驶员信息说明》附录A.10</remarks>
    Public Property Driver_Info As String

    ''' <summary>
    ''' 车辆厂家原固定编号
    ''' </summary>
    Public Property Vehicle_Orig_ID As String

    ''' <summary>
    ''' 车身颜色
    ''' </summary>
    Public Property Vehicle_Color As EnumCarColor

    ''' <summary>
    ''' 车辆型号
    ''' </summary>
    Public Property vehicle_Mode As String
    ''' <summary>
    ''' 道路运输证号
    ''' </summary>
    Public Property RTOLN As String

    ''' <summary>
    ''' 业主联系电话Owers_Tel
    ''' </summary>
    Public Property Owers_Tel As String

    ''' <summary>
    ''' 业主ID:国籍+身份证号
    ''' </summary>
    Public Property Owers_Orig_Id As String

    ''' <summary>
    ''' 业主/机构名称
    ''' </summary>
    Public Property OWERS_NAME As String
    ''' <summary>
    ''' 道路运输许可证号
    ''' </summary>
    Public Property RTPN As String

    ''' <summary>
    ''' 车辆类型
    ''' </summary>
    Public Property vehicle_Type As EnumGBVehicleType

    ''' <summary>
    ''' 道路运输车辆识别代码
    ''' </summary>
    Public Property vehicle_Nationality As String
    ''' <summary>
    ''' 车辆VIN号
    ''' </summary>
    Public Property Vin As String

    ''' <summary>
    ''' Filled from the 经营权到期提醒 entry by both FromBytes parsers and copied by ToVehicleInfo into
    ''' SecondUserPhone as its numeric value.
    ''' </summary>
    Public Property Trans_Type As TransType

End Class
''' <summary>
''' Adds bus route fields to the shared base; FromBytes stores the Seats entry in the base's
''' approved_Tonnage.
''' </summary>
Public Class ClassGBPlatformBusVehicleInfo
    Inherits ClassGBPlatformVehicleStateInfoBasic


    ''' <summary>
    ''' Copies fields into ClassVehicleInfo slots whose names differ from their contents, so
    ''' changing a mapping here changes what consumers of those slots read.
    ''' </summary>
    Public Function ToVehicleInfo(csn As Integer) As ClassVehicleInfo
        Dim rvalue As ClassVehicleInfo = New ClassVehicleInfo()
        With rvalue
            .BelongsTo = csn
            ' CStr on an enum gives its numeric value, not its name.
            .CarColor = CStr(Me.Vehicle_Color)
            .CarModel = Me.vehicle_Mode
            .VehicleNO = Me.Vin
            .Yzbm = Me.approved_Tonnage
            ' Converts between the two enums by underlying value, so the numbers must line up.
            .VehicleType = CType(Me.vehicle_Type, EnumCarTypeCn)
            .qiTa = Me.RTPN
            .Owner = Me.OWERS_NAME
            .OwnerMobileTelephone = Me.Owers_Tel
            .qiTa2 = Me.RTOLN
            ' OwnerAddress and OwnerPhone1 carry the Departure_ST and Des_St time strings.
            .OwnerAddress = Me.Departure_ST
            .SecondUserName = Me.Driver_Info
            .SecondUserPhone = CStr(Me.Trans_Type)
            .OwnerPhone1 = Me.Des_St
            .OwnerId = Me.vehicle_Nationality

            ' String.Format writes Bussiness_Area and BanLine_Type by enum name; the seats slot
            ' gets approved_Tonnage, and the start and end slots repeat Departure_ST and Des_St.
            .MemoInfo = String.Format("业主原ID:{0} 车辆原ID:{1} " & _
            "经营区域:{2} 班线类型:{3} 核定座位:{4} 始发地:{5} 目的地:{6} 开始时间:{7} 结束时间:{8}", _
                                     Me.Owers_Orig_Id, Me.Vehicle_Orig_ID, Me.Bussiness_Area, _
                                     Me.BanLine_Type, Me.approved_Tonnage, Me.Origin, _
                                     Me.Destination, Me.Departure_ST, Me.Des_St)


        End With

        Return rvalue
    End Function
    ''' <summary>
    ''' 开停运时间,时间以半角（UTC）时间格式表示
    ''' </summary>
    Public Property Des_St As String
    ''' <summary>
    ''' 出发时间:时间以半角（UTC）时间格式表示
    ''' </summary>
    Public Property Departure_ST As String
    Public Property BanLine_Type As EnumBanLineType
    Public Property Bussiness_Area As EnumBussinessArea

    ''' <summary>
    ''' Returns True only if every entry parsed. On the first failure it returns False; fields set
    ''' before the failure keep their values and later entries are not read.
    ''' </summary>
    Public Function FromBytes(msgData As Byte()) As Boolean
        Dim rValue As Boolean
        Try

            Dim msgSTR As String = ClassLibraryGB.ModulePacket.GetStringFromByteArray(msgData)
            ' An empty entry, for example after a trailing ';', splits into nothing and is
            ' skipped.
            Dim str As String() = msgSTR.Split(";"c)
            Dim enumValue As EnumVehicleStatusInfo
            Dim paras() As String
            For Each str0 As String In str
                ' The key ends at the first ':=', '=' or ':', and the rest is the value, so
                ' "Driver_Info=A:B" keeps both drivers.
                paras = str0.Split(New String() {":=", "=", ":"}, 2, StringSplitOptions.RemoveEmptyEntries)

                ' An entry with no value, such as "Vin=", leaves a single part and is skipped.
                If paras.Length >= 2 Then
                    ' The key must match an EnumVehicleStatusInfo name exactly, case included, or
                    ' be a number; an unknown key throws and aborts the whole parse.
                    enumValue = CType(System.Enum.Parse(GetType(EnumVehicleStatusInfo), paras(0)), EnumVehicleStatusInfo)
                    With Me
                        ' CByte throws for a member above 255; a parsed key with no Case here,
                        ' such as driver_vin, is accepted and ignored.
                        Select Case CByte(enumValue)
                            Case EnumVehicleStatusInfo.经营权到期提醒
                                ' Converting a String to an enum with CType reads the text as a
                                ' number, so "2" works but a member name throws.
                                .Trans_Type = CType(paras(1), TransType)
                            Case EnumVehicleStatusInfo.VIN号
                                .Vin = paras(1)
                            Case EnumVehicleStatusInfo.vehicle_Nationality
                                .vehicle_Nationality = paras(1)
                            Case EnumVehicleStatusInfo.Vehicle_Type
                                .vehicle_Type = CType(paras(1), EnumGBVehicleType)
                            Case EnumVehicleStatusInfo.RTPN
                                .RTPN = paras(1)
                            Case EnumVehicleStatusInfo.OWERS_NAME
                                .OWERS_NAME = paras(1)
                            Case EnumVehicleStatusInfo.Owers_orig_id
                                .Owers_Orig_Id = paras(1)
                            Case EnumVehicleStatusInfo.Owers_tel
                                .Owers_Tel = paras(1)
                            Case EnumVehicleStatusInfo.RTOLN
                                .RTOLN = paras(1)
                            Case EnumVehicleStatusInfo.vehicle_mode
                                .vehicle_Mode = paras(1)
                            Case EnumVehicleStatusInfo.Vehicle_Color
                                .Vehicle_Color = CType(paras(1), EnumCarColor)
                            Case EnumVehicleStatusInfo.Vehicle_Orig_ID
                                .Vehicle_Orig_ID = paras(1)
                            Case EnumVehicleStatusInfo.Driver_Info
                                .Driver_Info = paras(1)
                            Case EnumVehicleStatusInfo.Bussiness_Area
                                .Bussiness_Area = CType(paras(1), EnumBussinessArea)
                            Case EnumVehicleStatusInfo.BanLine_Type '0x18 BanLine_type
                                .BanLine_Type = CType(paras(1), EnumBanLineType)
                            ' Seat count is stored in approved_Tonnage, which ToVehicleInfo also
                            ' uses for the seats text.
                            Case EnumVehicleStatusInfo.Seats
                                .approved_Tonnage = paras(1)
                            ' Bus_Origin and Bus_Destination fill the shared Origin and
                            ' Destination.
                            Case EnumVehicleStatusInfo.Bus_Origin
                                .Origin = paras(1)
                            Case EnumVehicleStatusInfo.Bus_Destination
                                .Destination = paras(1)
                            Case EnumVehicleStatusInfo.Des_St
                                .Des_St = paras(1)
                            Case EnumVehicleStatusInfo.Departure_ST
                                .Departure_ST = paras(1)

                        End Select
                    End With 'Me
                End If
            Next
            rValue = True

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBPlatformBusVehicleInfo" & BitConverter.ToString(msgData))
            ' An exception jumps past the success return to ProcEnd, which returns False.
            GoTo ProcEnd
        End Try
        Return rValue
ProcEnd:
        rValue = False
        Return rValue
    End Function
End Class
''' <summary>
''' Adds cargo, guard, trailer and time-window fields to the shared base.
''' </summary>
Public Class ClassGBPlatformTrackVehicleInfo
    Inherits ClassGBPlatformVehicleStateInfoBasic


    ''' <summary>
    ''' Same parsing rules as the bus parser, with its own key set; a bad Tssl value does not make
    ''' it return False because SetTssl handles its own errors.
    ''' </summary>
    Public Function FromBytes(msgData As Byte()) As Boolean
        Dim rValue As Boolean
        Try

            Dim msgSTR As String = ClassLibraryGB.ModulePacket.GetStringFromByteArray(msgData)
            Dim str As String() = msgSTR.Split(";"c)
            Dim enumValue As EnumVehicleStatusInfo
            Dim paras() As String
            For Each str0 As String In str
                paras = str0.Split(New String() {":=", "=", ":"}, 2, StringSplitOptions.RemoveEmptyEntries)

                If paras.Length >= 2 Then
                    enumValue = CType(System.Enum.Parse(GetType(EnumVehicleStatusInfo), paras(0)), EnumVehicleStatusInfo)
                    With Me
                        Select Case CByte(enumValue)
                            Case EnumVehicleStatusInfo.经营权到期提醒
                                .Trans_Type = CType(paras(1), TransType)
                            Case EnumVehicleStatusInfo.VIN号
                                .Vin = paras(1)
                            ' driver_vin fills Traction.
                            Case EnumVehicleStatusInfo.driver_vin
                                .Traction = paras(1)
                            Case EnumVehicleStatusInfo.trailer_vin
                                .Trailer_Vin = paras(1)
                            Case EnumVehicleStatusInfo.vehicle_Nationality
                                .vehicle_Nationality = paras(1)
                            Case EnumVehicleStatusInfo.Vehicle_Type
                                .vehicle_Type = CType(paras(1), EnumGBVehicleType)
                            Case EnumVehicleStatusInfo.RTPN
                                .RTPN = paras(1)
                            Case EnumVehicleStatusInfo.OWERS_NAME
                                .OWERS_NAME = paras(1)
                            Case EnumVehicleStatusInfo.Owers_orig_id
                                .Owers_Orig_Id = paras(1)
                            Case EnumVehicleStatusInfo.Owers_tel
                                .Owers_Tel = paras(1)
                            Case EnumVehicleStatusInfo.RTOLN
                                .RTOLN = paras(1)
                            Case EnumVehicleStatusInfo.vehicle_mode
                                .vehicle_Mode = paras(1)
                            Case EnumVehicleStatusInfo.Vehicle_Color
                                .Vehicle_Color = CType(paras(1), EnumCarColor)
                            Case EnumVehicleStatusInfo.Vehicle_Orig_ID
                                .Vehicle_Orig_ID = paras(1)
                            Case EnumVehicleStatusInfo.Driver_Info
                                .Driver_Info = paras(1)
                            Case EnumVehicleStatusInfo.Guards_Info
                                .Guards_Info = paras(1)
                            Case EnumVehicleStatusInfo.approve_tonnage
                                .approved_Tonnage = paras(1)
                            Case EnumVehicleStatusInfo.dg_type
                                .Dg_type = CType(paras(1), EnumDGType)
                            Case EnumVehicleStatusInfo.cargo_name
                                .Cargo_Name = paras(1)
                            Case EnumVehicleStatusInfo.cargo_tonnage
                                .Cargo_Tonnage = paras(1)
                            Case EnumVehicleStatusInfo.origin
                                .Origin = paras(1)
                            Case EnumVehicleStatusInfo.destination
                                .Destination = paras(1)
                            ' The value is split and converted by SetTssl rather than stored as
                            ' text.
                            Case EnumVehicleStatusInfo.Tssl
                                .SetTssl(paras(1))

                        End Select
                    End With 'Me
                End If
            Next
            rValue = True

        Catch ex As Exception
            ' Unlike the bus parser, the log entry does not include the message bytes.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_EXG_Msg_Car_Info")
            GoTo ProcEnd
        End Try
        Return rValue
ProcEnd:
        rValue = False
        Return rValue
    End Function
    ''' <summary>
    ''' Same slots as the bus mapping, except OwnerAddress takes Guards_Info and OwnerPhone1 takes
    ''' Trailer_Vin.
    ''' </summary>
    Public Function ToVehicleInfo(csn As Integer) As ClassVehicleInfo
        Dim rvalue As ClassVehicleInfo = New ClassVehicleInfo()
        With rvalue
            .BelongsTo = csn
            .CarColor = CStr(Me.Vehicle_Color)
            .CarModel = Me.vehicle_Mode
            .VehicleNO = Me.Vin
            .Yzbm = Me.approved_Tonnage
            .VehicleType = CType(Me.vehicle_Type, EnumCarTypeCn)
            .qiTa = Me.RTPN
            .Owner = Me.OWERS_NAME
            .OwnerMobileTelephone = Me.Owers_Tel
            .qiTa2 = Me.RTOLN
            .OwnerAddress = Me.Guards_Info
            .SecondUserName = Me.Driver_Info
            .SecondUserPhone = CStr(Me.Trans_Type)
            .OwnerPhone1 = Me.Trailer_Vin
            .OwnerId = Me.vehicle_Nationality

            ' The time slots format DateTime values with the current culture; if no Tssl entry was
            ' parsed they show the default DateTime.
            .MemoInfo = String.Format("业主原ID:{0} 车辆原ID:{1} " & _
           "危险品分类:{2} 货物品名:{3} 吨位:{4} 始发地:{5} 目的地:{6} 开始时间:{7} 结束时间:{8}", _
                                    Me.Owers_Orig_Id, Me.Vehicle_Orig_ID, Me.Dg_type, _
                                    Me.Cargo_Name, Me.Cargo_Tonnage, Me.Origin, _
                                    Me.Destination, Me.TsslStartTime, Me.TsslEndTime)


        End With

        Return rvalue
    End Function
    ''' <summary>
    ''' Written only by SetTssl; the read-only properties below expose them.
    ''' </summary>
    Private _TsslEndTime As DateTime
    Private _TsslStartTime As DateTime

    Public ReadOnly Property TsslEndTime As DateTime
        Get
            Return _TsslEndTime
        End Get
    End Property
    Public ReadOnly Property TsslStartTime As DateTime
        Get
            Return _TsslStartTime
        End Get
    End Property
    ''' <summary>
    ''' Turns a "start|end" pair of Windows file times (100-nanosecond units, UTC) into the two time
    ''' properties.
    ''' </summary>
    Public Sub SetTssl(tssl As String)

        Try
            ' Fewer than two parts returns with both times unchanged; parts after the second are
            ' ignored.
            Dim str As String() = tssl.Split("|"c)
            If str.Length < 2 Then Return
            ' Both numbers are converted before either field is written, so non-numeric text
            ' leaves both times as they were.
            Dim startTick As Int64 = CLng(str(0))
            Dim endTick As Int64 = CLng(str(1))
            ' Start is stored before end is converted, so a negative end value throws after the
            ' start has already changed. End values 864000000000 above start are one day later.
            Me._TsslStartTime = DateTime.FromFileTimeUtc(startTick)
            Me._TsslEndTime = DateTime.FromFileTimeUtc(endTick)
        Catch ex As Exception
            ' Errors are logged here and do not reach FromBytes.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SetTssl")
        End Try


    End Sub
    Public Property Cargo_Tonnage As String
    Public Property Cargo_Name As String
    Public Property Dg_type As EnumDGType
    Public Property Guards_Info As String
    Public Property Trailer_Vin As String
    ''' <summary>
    ''' Filled from the driver_vin entry.
    ''' </summary>
    Public Property Traction As String
End Class

End Namespace
