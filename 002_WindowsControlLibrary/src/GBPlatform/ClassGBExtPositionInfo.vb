' Converts a position report between a byte body and the properties of this class. FromBytes reads
' a fixed 28-byte header: alert flags, status, latitude, longitude, elevation, speed, angle and a
' 6-byte BCD date. It then hands the rest of the body to BatchPositionExt. That routine walks the
' extension items one at a time and writes each decoded value onto the extra properties below.
' ToBytes writes the same header back and appends only the items queued in extInfoList through Add
' or AddExtPositionMsg, not the values parsed into properties. Parsing errors are logged or
' dropped, so a bad extension item leaves the matching properties at their previous values.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform

    ''' <summary>
    ''' Extends the basic position record with decoded extension values and a queue of extension
    ''' items for encoding.
    ''' </summary>
    Public Class ClassGBExtPositionInfo

        Inherits ClassGBBasicPositionInfo

        ''' <summary>
        ''' Items appended after the header by ToBytes. Only Add and AddExtPositionMsg fill this
        ''' list; FromBytes never does.
        ''' </summary>
        Dim extInfoList As New List(Of ClassExtPositionInfoMsg)

        ''' <summary>
        ''' Returns False only when the alert flags fail to parse or the header read throws, for
        ''' example on a body shorter than 28 bytes. Errors inside extension items are handled in
        ''' BatchPositionExt, so a report with broken extensions still returns True.
        ''' </summary>
        Public Overloads Function FromBytes(ByVal body() As Byte, ByVal sC As String, ByVal recBytes As Byte(), ByVal srcCmd As EnumGBMsgDefine, ByVal oriData As Byte(), ByVal is24bitLoadOn As Boolean) As Boolean

            Try
                ' Header offsets run 0, 4, 8, 12, 16, 18, 20, 22, and the extensions start at 28.
                Dim iOffset As Integer = 0
                With Me
                    Dim positionALert As New ClassGBPositionAlert
                    ' A failed alert parse is the only header check that makes the call fail
                    ' before anything else is assigned.
                    If positionALert.FromInt(GetDWordFromByte(body, iOffset)) Then
                        .AlertFlag = positionALert
                    Else
                        Return False
                    End If
                    iOffset += 4
                    Dim positionStatus As New ClassGBPositionStatus
                    ' Status is assigned whatever FromLong returns. The flag passed in decides how
                    ' the load bits are read.
                    Dim isOK As Boolean = positionStatus.FromLong(GetDWordFromByte(body, iOffset), is24bitLoadOn)
                    .Status = positionStatus
                    iOffset += 4
                    ' Latitude and longitude are stored as raw integers read from the body, with
                    ' no scaling applied here.
                    .Lat = GetDWordFromByte(body, iOffset)
                    iOffset += 4
                    .Lng = GetDWordFromByte(body, iOffset)
                    iOffset += 4
                    .Elevation = GetWordFromByte(body, iOffset)
                    iOffset += 2
                    .Speed = GetWordFromByte(body, iOffset)
                    iOffset += 2
                    .Angle = GetWordFromByte(body, iOffset)
                    iOffset += 2
                    ' The date is kept as a BCD string of 6 bytes. ToBytes turns it back into
                    ' bytes with GetBCDArray.
                    .DateBCD = GetDateBCDStr(body, 6, iOffset)
                    iOffset += 6
                    ' Extension parsing runs after Status is set. This order matters because the
                    ' &HE4 item overwrites Status.LoadOnStatus.
                    BatchPositionExt(body, iOffset, recBytes, srcCmd, oriData)
                    ' SimCard is set only after a complete header parse. On an exception it stays
                    ' unchanged.
                    .SimCard = sC
                    Return True
                End With
            Catch ex As Exception
                ' The log entry includes the whole original frame as hex so the failing report can
                ' be replayed.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetExtPosition" & BitConverter.ToString(oriData))

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing after logging if any step throws.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Try
                ' Indexes 0 to 27 give 28 bytes, which is the header size: 4+4+4+4+2+2+2 bytes,
                ' plus 6 bytes for the date.
                Dim data(27) As Byte
                Dim iOffset As Integer = 0
                With Me
                    ' Fields are written in the same order and widths that FromBytes reads them.
                    Dim tempByte() As Byte = ConvertInt32ToArray(CUInt(.AlertFlag.ToInt))
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 4
                    tempByte = ConvertInt32ToArray(.Status.GetPositionStatus)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 4
                    tempByte = ConvertInt32ToArray(.Lat)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 4
                    tempByte = ConvertInt32ToArray(.Lng)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 4
                    tempByte = ConvertShortToArray(.Elevation)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 2
                    tempByte = ConvertShortToArray(.Speed)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 2
                    tempByte = ConvertShortToArray(.Angle)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += 2
                    ' The date takes its real BCD length. The buffer size assumes 6 bytes, as
                    ' FromBytes reads.
                    tempByte = GetBCDArray(.DateBCD)
                    Array.Copy(tempByte, 0, data, iOffset, tempByte.Length)
                    iOffset += tempByte.Length
                    ' Each queued item grows the buffer by its own byte length and is copied at
                    ' the running offset. With two items of 5 and 3 bytes the result is 28+5+3 =
                    ' 36 bytes.
                    For Each extInfo In extInfoList
                        Dim tempByte2 = extInfo.ToBytes
                        Dim posDest As Integer = iOffset
                        Array.Resize(data, data.Length + tempByte2.Length)
                        Array.Copy(tempByte2, 0, data, posDest, tempByte2.Length)
                        iOffset += tempByte2.Length
                    Next
                End With
                Return data
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPositionFromClass")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Decodes one F3 device record into fields. Device IDs without a matching case are
        ''' ignored. A record too short for its case throws, and the exception is logged here so the
        ''' caller keeps parsing the next device.
        ''' </summary>
        Private Sub BatchExtDeviceMsg(ByVal oriData As Byte(), ByVal extDeviceID As EnumExternalDeviceIDF3, ByVal extMsgContent As Byte())
            Try
                Dim offset As Integer = 0
                Select Case extDeviceID
                    Case EnumExternalDeviceIDF3.基站定位

                    ' The four load sensor IDs share one layout of 4-byte integers: state, AD
                    ' value, weight, a skipped word, then a second weight.
                    Case EnumExternalDeviceIDF3.载重传感器, EnumExternalDeviceIDF3.载重传感器1, EnumExternalDeviceIDF3.载重传感器2, EnumExternalDeviceIDF3.载重传感器3
                        Dim LoadState = CType(GetInt32FromByteArray(extMsgContent, offset), EnumLoadOnState)
                        offset += 4
                        Dim ADValue = GetInt32FromByteArray(extMsgContent, offset)
                        offset += 4
                        ' The raw weight is multiplied by 100. A raw value of 25 becomes 2500.
                        Dim weight As Decimal = GetInt32FromByteArray(extMsgContent, offset) * 100
                        offset += 4
                        offset += 4
                        Dim weight1 As Decimal = GetInt32FromByteArray(extMsgContent, offset)
                        offset += 4
                        ' Only the first weight, the state and the AD value are passed on to the
                        ' weight handler.
                        AddWeightF3(extDeviceID, LoadState, weight, ADValue)
                    Case EnumExternalDeviceIDF3.双油耗传感器

                    Case EnumExternalDeviceIDF3.油耗传感器
                        ' Integer division gives a Double here. A raw value of 12345 becomes
                        ' 123.45.
                        Dim VOil1 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 100
                        offset += 4
                        offset += 4
                        Dim T1 As Decimal = (GetInt32FromByteArray(extMsgContent, offset) / 100)
                        offset += 4
                        Dim H1 As Decimal = (GetInt32FromByteArray(extMsgContent, offset) / 10)
                        ' The conversion to UInt16 rounds to a whole number, so 123.45 is stored
                        ' as 123. A negative value, or one above 65535, throws and is logged.
                        VOil = CType(VOil1, UInt16)
                    Case EnumExternalDeviceIDF3.油位传感器
                        ' The oil level sensor sends eight 4-byte values. Only the second value,
                        ' divided by 10, reaches VOil.
                        Dim OilN As Integer = GetInt32FromByteArray(extMsgContent, offset)
                        offset += 4
                        Dim VOil1 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        offset += 4
                        Dim VOil2 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        offset += 4
                        Dim OilP1 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        offset += 4
                        Dim OilP2 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        offset += 4
                        Dim T2 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        offset += 4
                        Dim Z1 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 1000
                        offset += 4
                        Dim V1 As Decimal = GetInt32FromByteArray(extMsgContent, offset) / 10
                        ' A raw value of 1006 gives 100.6, which is stored as 101.
                        VOil = CType(VOil1, UInt16)
                    Case EnumExternalDeviceIDF3.双油位传感器

                End Select
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchExtDeviceMsg")
            End Try
        End Sub

        ''' <summary>
        ''' Handles one extension item at startIndex, then calls itself on the rest of the body. It
        ''' stops once startIndex reaches the end. An item is normally one ID byte, one length byte
        ''' and that many body bytes. Any exception, such as a length that runs past the buffer, is
        ''' swallowed by the outer Catch, and all remaining items are skipped.
        ''' </summary>
        Private Sub BatchPositionExt(body() As Byte, ByVal startIndex As Integer, ByVal recBytes As Byte(), ByVal srcCmd As EnumGBMsgDefine, ByVal oriData As Byte())
            Try
                ' This is the end condition for the recursion, which also covers an empty body.
                If startIndex >= body.Length Then Exit Sub

                Dim extInfoID1 As EnumGBExtInfoIDEnum = body(startIndex)
                ' The body of this item is itself a list of items. It is copied into its own array
                ' and parsed from offset 0.
                If extInfoID1 = EnumGBExtInfoIDEnum.后续扩展 Then
                    startIndex += 1
                    Dim len1 As Byte = body(startIndex)
                    startIndex += 1
                    ' A length byte of 0 gives an empty array, so the nested call returns at once.
                    Dim subExtBodyBytes1(len1 - 1) As Byte
                    Array.Copy(body, startIndex, subExtBodyBytes1, 0, subExtBodyBytes1.Length)
                    BatchPositionExt(subExtBodyBytes1, 0, recBytes, srcCmd, oriData)
                    startIndex += len1
                ElseIf extInfoID1 = EnumGBExtInfoIDEnum.F3标准外设 Then
                    startIndex += 1
                    Dim didCount As Byte = body(startIndex) '设备数量
                    startIndex += 1
                    ' startIndex moves past every record, so the recursive call after the If picks
                    ' up right after the last device.
                    For i = 0 To didCount - 1
                        Dim didE As Byte = body(startIndex)
                        Dim dEMLen As Byte
                        startIndex += 1
                        dEMLen = body(startIndex)
                        startIndex += 1
                        Dim subDIDBody(dEMLen - 1) As Byte
                        Array.Copy(body, startIndex, subDIDBody, 0, subDIDBody.Length)
                        startIndex += subDIDBody.Length
                        BatchExtDeviceMsg(body, CType(didE, EnumExternalDeviceIDF3), subDIDBody)
                        '格式 设备类型id(1 which)，标识后长度(1 which),标识后内容(N which)
                    Next
                Else
                    ' For every other ID the item body is cut out first and startIndex is moved
                    ' past it, so unknown or empty cases still move the walk forward.
                    startIndex += 1
                    Dim len1 As Integer = body(startIndex)
                    startIndex += 1
                    Dim extInfoBodyBytes1(len1 - 1) As Byte
                    Array.Copy(body, startIndex, extInfoBodyBytes1, 0, extInfoBodyBytes1.Length)
                    startIndex += len1
                    With Me
                        ' Each case reads only its own copied body. Offsets inside a case start
                        ' from 0 and cannot reach later items.
                        Select Case extInfoID1
                            Case EnumGBExtInfoIDEnum.F3出厂标定

                                Dim offset1 As Integer = 0
                                Dim IDCount As Byte = extInfoBodyBytes1(offset1)

                                offset1 += 1
                                ' The content is decoded only when its first byte is &HE6. Any
                                ' other value leaves every field untouched.
                                If IDCount = &HE6 Then
                                    Dim ID As Byte = extInfoBodyBytes1(offset1)
                                    offset1 += 1
                                    Select Case ID
                                        Case EnumF3ExtInfoElementID.外设基站定位定义
                                            Try
                                                Dim locInfo As New ClassLocInfo
                                                With locInfo
                                                    .CurrentTime = Now
                                                    ' A count byte is followed by records of 20 bytes
                                                    ' each: MCC, MNC, area and cell at 2 bytes each,
                                                    ' then six skipped 2-byte values.
                                                    Dim Len2 As Byte = extInfoBodyBytes1(offset1)
                                                    offset1 += 1
                                                    ' Every record overwrites the same object, so only
                                                    ' the last record is kept. With a count of 2 the
                                                    ' records start at body offsets 3 and 23.
                                                    For j As Integer = 0 To Len2 - 1
                                                        .MCC = GetShortFromByteArray(extInfoBodyBytes1, offset1)
                                                        offset1 += 2
                                                        .MNC = CType(GetShortFromByteArray(extInfoBodyBytes1, offset1), EnumChinaTelcom)
                                                        offset1 += 2
                                                        .ILocSub = GetShortFromByteArray(extInfoBodyBytes1, offset1)
                                                        offset1 += 2
                                                        .ILocCell = GetShortFromByteArray(extInfoBodyBytes1, offset1)
                                                        offset1 += 2
                                                        offset1 += 2
                                                        offset1 += 2
                                                        offset1 += 2
                                                        offset1 += 2
                                                        offset1 += 2
                                                        offset1 += 2
                                                    Next
                                                End With
                                                ' LocInfo is replaced only when the whole loop
                                                ' finishes. If a read throws, the old value stays.
                                                .LocInfo = locInfo
                                            Catch ex As Exception
                                                My.Application.Log.WriteException(ex, TraceEventType.Critical, "neiDnl扩展" & BitConverter.ToString(extInfoBodyBytes1))
                                                ' 格式 内部电池量,小区MCC(2 BYTE),MNC(2 BYTE),SubLAC(2BYTE),SubCellID(2 BYTE),参考信号电平1(2 BYTE),参考信号电平N(2 BYTE)
                                            End Try

                                        Case EnumF3ExtInfoElementID.外设_后视摄像头

                                    End Select
                                End If


                            Case EnumGBExtInfoIDEnum.深度自定义扩展1

                                Dim offset1 As Integer = 0
                                Dim IDCount As Byte = extInfoBodyBytes1(offset1)
                                offset1 += 1
                                ' This uses the same &HE6 marker and ID layout as the F3 case
                                ' above.
                                If IDCount = &HE6 Then
                                    Dim ID As Byte = extInfoBodyBytes1(offset1)
                                    offset1 += 1
                                    Select Case ID
                                        Case EnumF3ExtInfoElementID.外设电压 '广林达电压 （在下面有处理，非E6中的）
                                            Dim VLen As Short = GetShortFromByteArray(extInfoBodyBytes1, offset1)
                                            offset1 += 2
                                            ' A 2-byte value is skipped, and the next single byte
                                            ' is divided by 100. A byte of 200 gives 2.0.
                                            .Voltage = extInfoBodyBytes1(offset1) / 100
                                            '如果解析成9999则是第二路
                                        Case EnumF3ExtInfoElementID.外设_第二路电压

                                    End Select
                                End If

                            Case EnumGBExtInfoIDEnum.远程计量仪表里程
                                .vMile = GetDWordFromByte(extInfoBodyBytes1, 0)

                            Case EnumGBExtInfoIDEnum.远程计量仪表油量
                                .VOil = GetWordFromByte(extInfoBodyBytes1, 0)

                            Case EnumGBExtInfoIDEnum.远程计量仪表速度
                                .VSpeed = GetWordFromByte(extInfoBodyBytes1, 0)

                            Case EnumGBExtInfoIDEnum.远程计量仪表辅助油量
                                .POil = GetWordFromByte(extInfoBodyBytes1, 0)
                            Case EnumGBExtInfoIDEnum.油耗仪
                                ' The word is divided by 1000, so 12500 gives 12.5.
                                .Voltage = GetWordFromByte(extInfoBodyBytes1, 0) / 1000

                            Case EnumGBExtInfoIDEnum.广林达电压
                                ' A single byte is divided by 10, so 120 gives 12.0.
                                .Voltage = extInfoBodyBytes1(0) / 10
                            Case EnumGBExtInfoIDEnum.广林达速度传感器

                            Case EnumGBExtInfoIDEnum.广林达密度监测

                            Case EnumGBExtInfoIDEnum.广林达密度温度监测

                            Case EnumGBExtInfoIDEnum.读卡器考勤信息

                            Case EnumGBExtInfoIDEnum.载重扩展设备 '两路正负电平(2BYTE)高3位状态，低13位重量（单位T）

                            Case EnumGBExtInfoIDEnum.BD星象信息

                            Case EnumGBExtInfoIDEnum.油耗传感器二 '扩展外设厂家，没定义固定类型的协议情况下，厂家自定义扩展格式
                                ' The first 4 bytes are skipped. The rest is read as a string and
                                ' kept only if it is a number; otherwise OOil is set to 0.
                                Dim offset2 As Integer = 0
                                offset2 += 4 '1 byte 标识 4 byte 校准值 1 byte 计算重新德值 1 byte ID的数值类型*N 1 byte值得长度*N  N byte值内容
                                Dim str1 As String = GetStringFromByteArray(extInfoBodyBytes1, extInfoBodyBytes1.Length - offset2, offset2)
                                If str1.Length > 0 And IsNumeric(str1) Then
                                    .OOil = CType(str1, Double)
                                Else
                                    .OOil = 0
                                End If
                            Case EnumGBExtInfoIDEnum.C1扩展数值 '1信息ID 1信息长度 例如extInfoBody 03 03 两个传感器AB  03 01 04 AB两种报警
                                Dim offset2 As Integer = 0
                                ' Every byte of the body becomes one alarm value. These are
                                ' appended, so the list grows across calls on the same instance.
                                While offset2 < extInfoBodyBytes1.Length
                                    extAlertList.Add(CType(extInfoBodyBytes1(offset2), EnumGBAlarm))
                                    offset2 += 1
                                End While

                            Case EnumGBExtInfoIDEnum.油量信息累加
                                Dim offset2 As Integer = 0
                                ' The body is a count byte, a 2-byte oil value and a selector
                                ' byte. The value's scale and target field depend on the selector.
                                Dim sensorNum As Byte = extInfoBodyBytes1(offset2) '传感器个数
                                offset2 += 1
                                Dim VOilNum As Double = GetWordFromByte(extInfoBodyBytes1, offset2) '第offset2的油量
                                offset2 += 2
                                ' With a value of 1234: selector 0 sets OOil to 1234, 1 sets POil
                                ' to 12340, 2 sets VOil to 123.4 (stored as 123), and 3 sets POil
                                ' to 123.4. Any other selector leaves them all unchanged.
                                Select Case extInfoBodyBytes1(offset2)
                                    Case &H0
                                        .OOil = VOilNum
                                    Case &H1
                                        .POil = VOilNum * 10
                                    Case &H2
                                        .VOil = VOilNum / 10
                                    Case &H3
                                        .POil = VOilNum / 10
                                End Select

                            Case EnumGBExtInfoIDEnum.两轴X和Y
                                Dim offset2 As Integer = 0
                                ' Each axis is a 2-byte value decoded by GetAccNum.
                                .AccX = GetAccNum(extInfoBodyBytes1, offset2)
                                offset2 += 2
                                .AccY = GetAccNum(extInfoBodyBytes1, offset2)
                                offset2 += 2
                                ' Z is read only when bytes remain after X and Y. A 4-byte body
                                ' leaves AccZ as it was.
                                If extInfoBodyBytes1.Length > offset2 Then .AccZ = GetAccNum(extInfoBodyBytes1, offset2)
                                offset2 += 2
                            Case EnumGBExtInfoIDEnum.F3报警数据二次压缩数据帧
                                .vocData = extInfoBodyBytes1
                            Case EnumGBExtInfoIDEnum.视频头遮挡数据
                                .hsData = extInfoBodyBytes1
                            Case EnumGBExtInfoIDEnum.机械舱传感器数据
                                .ocSensorData = extInfoBodyBytes1
                            Case EnumGBExtInfoIDEnum.超速报警
                                Dim overSpeedAlert As New ClassGBOverSpeedExtInfo
                                Dim ret = overSpeedAlert.FromBytes(extInfoBodyBytes1)
                                If ret = True Then
                                    .OverSpeedExtendInfo = overSpeedAlert
                                End If
                            Case EnumGBExtInfoIDEnum.区域路线报警
                                Dim regionRoadAlert As New ClassGBRegionRoadAlertExt
                                Dim ret = regionRoadAlert.FromBytes(extInfoBodyBytes1)
                                If ret = True Then
                                    .RegionRoadAlert = regionRoadAlert
                                End If
                            Case EnumGBExtInfoIDEnum.路段行驶时间报警
                                Dim roadDriveTimeAlert As New ClassGBRoadDriveTimeExt
                                Dim ret = roadDriveTimeAlert.FromBytes(extInfoBodyBytes1)
                                If ret = True Then
                                    .RoadDriveTimeAlert = roadDriveTimeAlert
                                End If
                            Case EnumGBExtInfoIDEnum.气缸称压力
                                ' Scaled by 10000, so 25000 gives 2.5.
                                .presure = GetDWordFromByte(extInfoBodyBytes1, 0) / 10000
                            Case EnumGBExtInfoIDEnum.重量信息
                                ' Also scaled by 10000. Compare the case just below, which stores
                                ' its 2-byte value unscaled.
                                .weight = CType((GetDWordFromByte(extInfoBodyBytes1, 0) / 10000), Decimal)
                            Case EnumGBExtInfoIDEnum.重量浩瀚称
                                .weight = CType((GetShortFromByteArray(extInfoBodyBytes1, 0)), Decimal)
                            Case EnumGBExtInfoIDEnum.AD值
                                .weightAd1 = CType((GetShortFromByteArray(extInfoBodyBytes1, 0)), Decimal)
                                .weightAd2 = CType((GetShortFromByteArray(extInfoBodyBytes1, 2)), Decimal)
                            Case EnumGBExtInfoIDEnum.温度
                                ' Stored as text after dividing by 10, so 253 becomes "25.3".
                                .temp = CType((GetDWordFromByte(extInfoBodyBytes1, 0) / 10), String)
                            Case EnumGBExtInfoIDEnum.湿度
                                .humidity = CType(GetDWordFromByte(extInfoBodyBytes1, 0) / 10, Decimal)
                            Case EnumGBExtInfoIDEnum.HDSS
                                ' Only the third byte of the body is read.
                                Dim offset2 As Integer = 2
                                Dim sdByte As Byte = extInfoBodyBytes1(offset2)
                                ' Each 2-bit field in bits 0–1 and 2–3 marks a fault when it
                                ' equals 2. For example, 0x06 has 2 in bits 0–1 and so sets the
                                ' flag.
                                If (sdByte And 3) = 2 Then .sdCardFault = True
                                If ((sdByte >> 2) And 3) = 2 Then .sdCardFault = True
                                ' Taken together, these two checks set the full flag when any of
                                ' bits 4 to 7 is set. The flags are only ever set here, never
                                ' cleared.
                                If ((sdByte >> 4) And -1) <> 0 Then .sdCardFull = True
                                If ((sdByte >> 5) And -1) <> 0 Then .sdCardFull = True
                            Case EnumGBExtInfoIDEnum.三轴传感器_1OBDCode
                            ' The bytes are load state, raw X, then Y, Z and temperature through
                            ' GetTempNum. The load state overwrites the value FromBytes took from
                            ' the status word.
                            Case &HE4
                                Dim offset2 As Integer = 0
                                .Status.LoadOnStatus = CType(extInfoBodyBytes1(offset2), EnumLoadOnState)
                                offset2 += 1
                                .AccX = CType(extInfoBodyBytes1(offset2), Integer)
                                offset2 += 1
                                .AccY = GetTempNum(extInfoBodyBytes1(offset2))
                                offset2 += 1
                                .AccZ = GetTempNum(extInfoBodyBytes1(offset2))
                                offset2 += 1
                                .temp = CType(GetTempNum(extInfoBodyBytes1(offset2)), String)
                            Case &HB0
                                Dim offset2 As Integer = 0
                                ' A 4-byte integer is divided by 10000, so 15000 gives 1.5.
                                .hoil = GetInt32FromByteArray(extInfoBodyBytes1, 0)
                                .hoil = .hoil / 10000
                            Case EnumGBExtInfoIDEnum.视频报警
                                Dim videoAlert As New ClassGBVideoAlert
                                videoAlert.FromInt32(GetInt32FromByteArray(extInfoBodyBytes1, 0))
                                .videoAlert = videoAlert
                            Case EnumGBExtInfoIDEnum.视频信号丢失报警
                                .videoLostAlert = GetVideoSignalLostAlert(GetInt32FromByteArray(extInfoBodyBytes1, 0))
                            Case EnumGBExtInfoIDEnum.视频信号遮挡报警
                                .videoMaskAlert = GetVideoSignalMaskAlert(GetInt32FromByteArray(extInfoBodyBytes1, 0))
                            Case EnumGBExtInfoIDEnum.视频存储异常报警
                                .videoMemoryFaultAlert = GetVideoMemoryFaultAlert(GetShortFromByteArray(extInfoBodyBytes1, 0))
                            ' Bits 0, 1 and 2 of the first 2-byte value each add one label. Labels
                            ' after the first start with a space. If only bit 1 is set, the text
                            ' begins with a space.
                            Case &H18
                                Dim offset2 As Integer = 0
                                Dim state1 As UInt16 = GetShortFromByteArray(extInfoBodyBytes1, offset2)
                                offset2 += 2
                                Dim state2 As Byte = extInfoBodyBytes1(offset2)
                                offset2 = 0
                                Dim sBuilder As New Text.StringBuilder
                                ' Each bit is found by shifting right by offset2 and masking with
                                ' 1. For example, state1 = 5 selects the labels for bits 0 and 2.
                                Dim tempByte As Byte = CType(state1 >> offset2 And 1, Byte)
                                If tempByte = 1 Then
                                    sBuilder.AppendFormat("疲劳驾驶")
                                End If
                                offset2 += 1
                                tempByte = state1 >> offset2 And 1
                                If tempByte = 1 Then
                                    sBuilder.AppendFormat(" 打电话")
                                End If
                                offset2 += 1
                                tempByte = CType(state1 >> offset2 And 1, Byte)
                                If tempByte = 1 Then
                                    sBuilder.AppendFormat(" 抽烟")
                                End If
                                ' An empty string means no bits were set.
                                .abnormalDriveAlert = IIf(sBuilder.ToString.Length > 0, sBuilder.ToString, "")
                            ' The layout is a 2-byte BCD MCC, a 1-byte MNC, then area and cell as
                            ' length-prefixed ASCII hex text. A length of 4 with the text "1A2B"
                            ' gives 6699.
                            Case 225
                                Try
                                    Dim locInfo As New ClassLocInfo
                                    With locInfo
                                        .CurrentTime = Now
                                        Dim offset2 As Integer = 0
                                        .MCC = ConvertBcdToUInt(extInfoBodyBytes1, offset2, 2)
                                        offset2 += 2
                                        .MNC = CType(extInfoBodyBytes1(offset2), EnumChinaTelcom)
                                        offset2 += 1
                                        Dim localSubLen As Integer = extInfoBodyBytes1(offset2)
                                        offset2 += 1
                                        ' Text that is not valid hex throws. The empty Catch then
                                        ' leaves LocInfo as it was.
                                        .ILocSub = CUInt(Convert.ToInt32(Text.Encoding.ASCII.GetString(extInfoBodyBytes1, offset2, localSubLen), 16))
                                        offset2 += localSubLen
                                        Dim localIDLen As Integer = extInfoBodyBytes1(offset2)
                                        offset2 += 1
                                        .ILocCell = CUInt(Convert.ToInt32(Text.Encoding.ASCII.GetString(extInfoBodyBytes1, offset2, localIDLen), 16))
                                    End With
                                    ' Assigned only after every field has parsed.
                                    .LocInfo = locInfo
                                Catch ex As Exception
                                End Try

                            Case EnumGBExtInfoIDEnum.温度传感器系列 '一个温度通道占用2字节 最后一字节表示开关量
                                Dim offset2 As Integer = 0
                                .temp = CType(GetShortFromByteArray(extInfoBodyBytes1, 0) / 10, String)
                            Case EnumGBExtInfoIDEnum.C1累加油量传感器系列
                                .OOil = GetShortFromByteArray(extInfoBodyBytes1, 0)

                            Case EnumGBExtInfoIDEnum.小区信息
                                Try
                                    Dim locInfo As New ClassLocInfo
                                    With locInfo
                                        .CurrentTime = Now
                                        Dim offset2 As Integer = 0
                                        ' A count byte is followed by 7-byte records: 2 BCD bytes
                                        ' for MCC, 1 byte for MNC, then two ASCII hex characters
                                        ' each for area and cell. Area and cell therefore range
                                        ' from 0 to 255.
                                        Dim len2 As Byte = extInfoBodyBytes1(offset2)
                                        offset2 += 1
                                        For j As Integer = 0 To len2 - 1
                                            .MCC = CType(ConvertBcdToUInt(extInfoBodyBytes1, offset2, 2), Integer)
                                            offset2 += 2
                                            .MNC = CType(extInfoBodyBytes1(offset2), EnumChinaTelcom)
                                            offset2 += 1
                                            ' Every record overwrites the same object, so the last
                                            ' record is the one kept.
                                            .ILocSub = CUInt(Convert.ToInt32(Text.Encoding.ASCII.GetString(extInfoBodyBytes1, offset2, 2), 16))
                                            offset2 += 2
                                            .ILocCell = CUInt(Convert.ToInt32(Text.Encoding.ASCII.GetString(extInfoBodyBytes1, offset2, 2), 16))
                                            offset2 += 2
                                        Next
                                    End With
                                    .LocInfo = locInfo
                                Catch ex As Exception
                                    ' All three buffers are logged so the item can be traced back
                                    ' to the frame it came from.
                                    My.Application.Log.WriteException(ex, TraceEventType.Critical, $"BatchPositionExt_locinfo,extBody:{BitConverter.ToString(extInfoBodyBytes1)},recBytes:{BitConverter.ToString(recBytes)},oriData:{BitConverter.ToString(oriData)}")
                                End Try
                        End Select
                    End With
                End If
                ' Moves on to the next item. This runs after every branch, including the nested
                ' and device-list cases.
                BatchPositionExt(body, startIndex, recBytes, srcCmd, oriData)

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Turns a 12-bit reading into a value from about -8 to +8, where 2048 counts equal 8.
        ''' </summary>
        Private Function GetAccNum(ByVal extBody As Byte(), ByVal i As Integer) As Double
            ' Only the low 12 bits are used. Bit 11 is the sign.
            Dim acc As Integer = GetShortFromByteArray(extBody, i) And 4095
            Dim fx As Byte = acc >> 11 And 1

            ' A negative reading is turned into -(4095 - acc). So 4095 gives 0, and 2048 gives
            ' -2047, which is about -7.996.
            If IIf(fx = 0, 1, -1) < 0 Then
                Dim temp1 As Short = CShort(4095 - acc)
                acc = CShort(-temp1)
            End If
            ' A reading of 1024 gives 1024 / 2048 * 8 = 4.0.
            Return acc / 2048 * 8
        End Function

        ''' <summary>
        ''' Queues an item built from an ID, a length and an integer value. ToBytes appends it after
        ''' the header.
        ''' </summary>
        Public Sub Add(ByVal msgId As EnumGBExtInfoIDEnum, ByVal len As Integer, ByVal msg As Integer)
            Try
                Dim extInfo1 As New ClassExtPositionInfoMsg(msgId, len, msg)
                extInfoList.Add(extInfo1)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "add1")
            End Try
        End Sub

        Public Sub Add(ByVal ei As ClassExtPositionInfoMsg)
            Try
                extInfoList.Add(ei)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "add2")
            End Try
        End Sub

        ''' <summary>
        ''' Wraps the alert's encoded bytes as an item with a matching ID and queues it.
        ''' </summary>
        Public Sub AddExtPositionMsg(ByVal overSpeedAlert As ClassGBOverSpeedExtInfo)
            Try
                Dim ext As New ClassExtPositionInfoMsg
                With ext
                    .ExtInfoID = EnumGBExtInfoIDEnum.超速报警附加信息
                    .ExtInfoBody = overSpeedAlert.ToBytes
                    ' The length must fit in one byte. A body longer than 255 bytes throws, is
                    ' logged, and nothing is queued.
                    .ExtInfoLength = CType(.ExtInfoBody.Length, Byte)
                End With
                Add(ext)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddExtPositionMsg")
            End Try
        End Sub
        Public Sub AddExtPositionMsg(ByVal rRA As ClassGBRegionRoadAlertExt)
            Try
                Dim ext As New ClassExtPositionInfoMsg
                With ext
                    .ExtInfoID = EnumGBExtInfoIDEnum.进出区域_路线报警附加信息
                    .ExtInfoBody = rRA.ToBytes
                    .ExtInfoLength = CType(.ExtInfoBody.Length, Byte)
                End With
                Add(ext)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddExtPositionMsg1")
            End Try
        End Sub
        Public Sub AddExtPositionMsg(ByVal driverTime As ClassGBRoadDriveTimeExt)
            Try
                Dim ext As New ClassExtPositionInfoMsg
                With ext
                    .ExtInfoID = EnumGBExtInfoIDEnum.路段行驶时间不足或过长附加信息
                    .ExtInfoBody = driverTime.ToBytes
                    .ExtInfoLength = CType(.ExtInfoBody.Length, Byte)
                End With
                Add(ext)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddExtPositionMsg2")
            End Try
        End Sub

        ''' <summary>
        ''' These two flags are only ever set to True by the parser.
        ''' </summary>
        Public Property sdCardFull As Boolean
        Public Property sdCardFault As Boolean
        Public Property AccZ As Double
        Public Property AccY As Double
        Public Property AccX As Double
        Public Property vocData As Byte()
        Public Property hsData As Byte()
        Public Property ocSensorData As Byte()
        Public Property weight As Decimal
        Public Property weightAd2 As Decimal
        Public Property weightAd1 As Decimal
        Public Property presure As Double
        Public Property Voltage As Double
        Public Property POil As Double
        Public Property OOil As Double
        Public Property hoil As Double
        Public Property vMile As Double
        ''' <summary>
        ''' Decoded results are rounded when stored here.
        ''' </summary>
        Public Property VOil As UInt16
        Public Property VSpeed As UInt16
        ''' <summary>
        ''' These three start as empty objects. The parser replaces them only when the sub-parser's
        ''' FromBytes returns True.
        ''' </summary>
        Public Property OverSpeedExtendInfo As New ClassGBOverSpeedExtInfo
        Public Property RegionRoadAlert As New ClassGBRegionRoadAlertExt
        Public Property RoadDriveTimeAlert As New ClassGBRoadDriveTimeExt

        ''' <summary>
        ''' Replaced only by a complete cell-location parse. A failed parse keeps the previous
        ''' object.
        ''' </summary>
        Public Property LocInfo As New ClassLocInfo
        Public Property temp As String
        Public Property humidity As Decimal
        Public Property videoAlert As New ClassGBVideoAlert
        Public Property videoLostAlert As String = ""
        Public Property videoMaskAlert As String = ""
        Public Property videoMemoryFaultAlert As String = ""
        Public Property abnormalDriveAlert As String = ""

        ''' <summary>
        ''' Alarms from the C1 item collect here in the order their bytes appear.
        ''' </summary>
        Public Property extAlertList As New List(Of EnumGBAlarm)
        ''' <summary>
        ''' Joins the header fields and decoded extension values with commas. The extension objects
        ''' are formatted through their own ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Return .AlertFlag.ToString & "," & .Angle & "," & .DateBCD & "," & .Elevation & "," & .Lat & "," & .Lng & "," & .SimCard & "," & .Speed & "," & .Status.ToString & "," & _
                    .OverSpeedExtendInfo.ToString & "," & .RegionRoadAlert.ToString & "," & .RoadDriveTimeAlert.ToString & "," & .RoadDriveTimeAlert.ToString & "," & .vMile & "," & .VOil & "," & .VSpeed _
                    & "," & .POil & "," & .Voltage & "," & .presure & "," & .weight & "," & .AccX & "," & .AccY & "," & .AccZ & "," & .OOil & "," & .hoil
            End With
        End Function

    End Class
End Namespace
