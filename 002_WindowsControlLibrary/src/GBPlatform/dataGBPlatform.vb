' Converts the byte layouts of inter-platform messages to and from typed objects. Each FromBytes
' walks a local cursor through fixed-width fields in order, using ModulePacket helpers for
' multi-byte integers and strings. Fields assigned before an error stay set. Any exception is
' logged as Critical through My.Application.Log and turns into a False result. Length-prefixed
' payloads are checked against the bytes that remain before they are copied.
' ClassGBPlatformGNSSData and ClassGBMultiMediaSearchAckBasic are the types that encode as well as
' decode.
Namespace GBPlatform
''' <summary>
''' Multimedia search result entry: three one-byte header fields followed by a position block that
''' ClassGBBasicPositionInfo encodes and decodes.
''' </summary>
Public Class ClassGBMultiMediaSearchAckBasic

    Public Property Position As ClassGBBasicPositionInfo

    Public Property ActionType As EnumGBMutiMediaEventCode

    Public Property ChannelID As Byte

    Public Property MultiMediaType As EnumMultiMediaType

    ''' <summary>
    ''' Builds a 31-byte buffer. Bytes 0 to 2 hold media type, channel and event code, and the
    ''' position bytes are copied from offset 3, leaving any unused tail as zeros. If Position is
    ''' Nothing or its bytes exceed the 28 slots left, the exception is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function ToBytes() As Array
        Try
            Dim bodybyte(30) As Byte
            With Me
                Dim iii As Integer = 0
                bodybyte(iii) = .MultiMediaType
                iii += 1
                bodybyte(iii) = .ChannelID
                iii += 1
                bodybyte(iii) = .ActionType
                iii += 1
                Dim positionBytes As Byte() = .Position.ToBytes

                Array.Copy(positionBytes, 0, bodybyte, iii, positionBytes.Length)

            End With
            Return bodybyte
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBMultiMediaSearchAckBasic_ToBYtes")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the same three header bytes from offset i and then hands every remaining byte of body
    ''' to ClassGBBasicPositionInfo.FromBytes with simCard and the 24-bit flag. It returns True even
    ''' when the position decode fails, and in that case Position keeps its previous value. False
    ''' comes only from an exception while reading the header or copying.
    ''' </summary>
    Public Function FromBytes(ByVal body() As Byte, ByVal i As Integer, ByVal simCard As String, _is24bitLoadOn As Boolean) As Boolean
        Try
            With Me
                .MultiMediaType = body(i)
                i += 1
                .ChannelID = body(i)
                i += 1
                .ActionType = body(i)
                i += 1
                ' Sized to the rest of the buffer, so when the header ends exactly at the end of
                ' body this is an empty array.
                Dim bb(body.Length - i - 1) As Byte
                Array.Copy(body, i, bb, 0, bb.Length)
                Dim p As New ClassGBBasicPositionInfo
                Dim ddd As Boolean = p.FromBytes(bb, simCard, _is24bitLoadOn)
                If ddd Then
                    .Position = p
                End If
                i += bb.Length
                Return True
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBMultiMediaSearchAckBasic_FromBYtes")
        End Try
        Return False
    End Function


End Class

''' <summary>
''' Alarm message whose variable-length text follows a 15-byte fixed header.
''' </summary>
Public Class ClassGBPlatformAlermMsgBasic
    ''' <summary>
    ''' Layout: 1 byte source, 2 bytes alarm type, 8 bytes UTC time converted by GetDateFromUtc, 4
    ''' bytes content length, then that many bytes of text. For example, a declared length of 10
    ''' requires data to hold at least 25 bytes.
    ''' </summary>
    Public Function FromBytes(ByVal data() As Byte) As Boolean
        Try
            Dim startIndex As Integer = 0
            With Me
                .WarnSrc = data(startIndex)
                startIndex += 1

                .WarnType = ModulePacket.GetShortFromByteArray(data, startIndex)
                startIndex += 2

                .AlertDate = GetDateFromUtc(ModulePacket.GetLongFromByte(data, startIndex))
                startIndex += 8

                Dim uploadlen As UInt32 = ModulePacket.GetInt32FromByteArray(data, startIndex)
                startIndex += 4
                ' Guards the copy. A declared length larger than the bytes left throws, and the
                ' Catch logs it with a hex dump of data and returns False. WarnSrc, WarnType and
                ' AlertDate stay set from before the throw.
                If uploadlen > data.Length - startIndex Then
                    Throw New ArgumentOutOfRangeException("uploadlen")
                End If
                Dim bb(uploadlen - 1) As Byte
                Array.Copy(data, startIndex, bb, 0, bb.Length)
                .WarnContent = ModulePacket.GetStringFromByteArray(bb)
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBPlatformAlermMsgBasic_FromBytes" & BitConverter.ToString(data))
        End Try
        Return False
    End Function

    Public Property WarnSrc As EnumGBUpPlatformWarnMsgADPTInfoWarnSrc

    Public Property WarnType As EnumGBAlarm

    Public Property AlertDate As Date

    Public Property WarnContent As String

End Class

''' <summary>
''' Supervision-request form of the alarm. It parses a fixed layout with no length-prefixed text, so
''' WarnContent is left unset.
''' </summary>
Public Class ClassGBPlatformAlermMsgREQ
    Inherits ClassGBPlatformAlermMsgBasic

    ''' <summary>
    ''' Declared without Overrides, so it hides the base FromBytes, and a call made through a
    ''' ClassGBPlatformAlermMsgBasic reference runs the base parser instead. Layout is the shared
    ''' 1+2+8 header, a 4-byte supervision ID, an 8-byte UTC end time, a 1-byte level, then
    ''' fixed-width strings of 16, 20 and 32 bytes, 92 bytes in all. Vno is not filled here.
    ''' </summary>
    Public Function FromBytes(ByVal data() As Byte) As Boolean
        Try
            Dim startIndex As Integer = 0
            With Me
                .WarnSrc = data(startIndex)
                startIndex += 1

                .WarnType = ModulePacket.GetShortFromByteArray(data, startIndex)
                startIndex += 2

                .AlertDate = GetDateFromUtc(ModulePacket.GetLongFromByte(data, startIndex))
                startIndex += 8

                .SupervisionID = ModulePacket.GetDWordFromByte(data, startIndex)
                startIndex += 4

                .SupervisionEndTime = GetDateFromUtc(ModulePacket.GetLongFromByte(data, startIndex))
                startIndex += 8

                .supervisionLevel = data(startIndex)
                startIndex += 1

                ' Fixed-width field: the cursor moves past all 16 bytes whatever length the
                ' decoded string has, which keeps the following offsets aligned.
                .supervisor = ModulePacket.GetStringFromByteArray(data, 16, startIndex)
                startIndex += 16

                .supervisorTel = ModulePacket.GetStringFromByteArray(data, 20, startIndex)
                startIndex += 20

                .supervisorEmail = ModulePacket.GetStringFromByteArray(data, 32, startIndex)

            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_Warn_Msg_Urge_Tod_Req")
        End Try
        Return False
    End Function

    Public Property SupervisionID As UInt32

    Public Property SupervisionEndTime As Date

    Public Property supervisionLevel As EnumGBPlatformSuperVisionLevel

    Public Property supervisor As String

    Public Property supervisorTel As String

    Public Property supervisorEmail As String

    Public Property Vno As String

End Class

''' <summary>
''' Exchange message for one vehicle, carrying a raw sub-payload whose meaning depends on
''' SubDataType.
''' </summary>
Public Class ClassGBPlatformExgMsg

    Public Property VehicleNo As String

    Public Property CarColor As EnumCarColor

    Public Property SubDataType As GBUpPlatformSubDataType

    Public Property SubData As Array


    ''' <summary>
    ''' Reads mc.Msgbody as a 21-byte plate string, a 1-byte colour, a 2-byte sub type and a 4-byte
    ''' length, so the payload starts at offset 28.
    ''' </summary>
    Public Function FromBytes(ByVal mc As MsgContentPlatform) As Boolean
        Try
            Dim startindex As Integer = 0

            With Me
                .VehicleNo = ModulePacket.GetStringFromByteArray(mc.Msgbody, 21, startindex)
                startindex += 21

                .CarColor = mc.Msgbody(startindex)
                startindex += 1

                .SubDataType = ModulePacket.GetShortFromByteArray(mc.Msgbody, startindex)
                startindex += 2

                Dim subdatalen As Int32 = ModulePacket.GetInt32FromByteArray(mc.Msgbody, startindex)
                startindex += 4
                ' A zero or negative length leaves SubData untouched, which is Nothing on a fresh
                ' instance. A length beyond the remaining bytes throws and ends in False.
                If subdatalen > 0 Then
                    If subdatalen > mc.Msgbody.Length - startindex Then
                        Throw New ArgumentOutOfRangeException("subdatalen")
                    End If
                    Dim bb(subdatalen - 1) As Byte
                    Array.Copy(mc.Msgbody, startindex, bb, 0, subdatalen)
                    .SubData = bb
                End If

            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBPlatformExgMsg" & BitConverter.ToString(mc.Msgbody))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows the sub type as a number and as its enum name, which is blank when the value has no
    ''' defined name. SubData appears as hyphen-separated hex pairs such as 01-A2, or empty when it
    ''' is Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return String.Format("子业务类型:{0},子业务名称:{1},车牌号:{2},颜色:{3},数据:{4}", .SubDataType, System.[Enum].GetName(GetType(GBUpPlatformSubDataType), .SubDataType), .VehicleNo, .CarColor, If(.SubData Is Nothing, String.Empty, BitConverter.ToString(CType(.SubData, Byte()))))
        End With
    End Function
End Class

''' <summary>
''' GNSS fix with a fixed 36-byte wire form that ToBytes writes and FromBytes reads in the same
''' field order.
''' </summary>
<Serializable()>
Public Class ClassGBPlatformGNSSData

    Public Property IsEncrypt As EnumGBIsEncrypt

    Public Property RecDate As Date

    Public Property lng As Single

    Public Property Lat As Single

    Public Property Vec1 As UInt16

    Public Property Vec2 As UInt16

    Public Property Vec3 As UInt32

    Public Property Direction As UInt16

    Public Property Altitude As UInt16

    Public Property VehicleState As UInt32

    Public Property AlarmState As UInt32

    ''' <summary>
    ''' Field widths in order: encrypt flag 1, date 7, longitude 4, latitude 4, Vec1 2, Vec2 2, Vec3
    ''' 4, direction 2, altitude 2, vehicle state 4, alarm state 4, totalling 36. On an exception
    ''' the error is logged and the partly filled buffer is still returned rather than Nothing.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim bGNSS(35) As Byte
        Try
            With Me
                Dim yy As Integer = 0
                bGNSS(yy) = .IsEncrypt
                yy += 1
                bGNSS(yy) = .RecDate.Day
                yy += 1
                bGNSS(yy) = .RecDate.Month
                yy += 1
                ' The year is split high byte first, so a year of 0x07D0 is written as 07 then D0,
                ' which is the order GetDateForGnssData uses to rebuild it.
                bGNSS(yy) = (.RecDate.Year >> 8) And &HFF
                yy += 1
                bGNSS(yy) = .RecDate.Year And &HFF
                yy += 1
                bGNSS(yy) = .RecDate.Hour And &HFF
                yy += 1
                bGNSS(yy) = .RecDate.Minute And &HFF
                yy += 1
                bGNSS(yy) = .RecDate.Second And &HFF
                yy += 1

                Dim bb() As Byte
                ' Degrees are scaled to millionths and rounded by CUInt, so 22.5 becomes 22500000.
                ' A negative value cannot convert to UInt32 and raises OverflowException, which
                ' lands in the Catch.
                bb = ModulePacket.ConvertInt32ToArray(CUInt(.lng * 1000000.0))
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertInt32ToArray(CUInt(.Lat * 1000000.0))
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertShortToArray(.Vec1)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertShortToArray(.Vec2)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertInt32ToArray(.Vec3)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertShortToArray(.Direction)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertShortToArray(.Altitude)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertInt32ToArray(.VehicleState)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

                bb = ModulePacket.ConvertInt32ToArray(.AlarmState)
                Array.Copy(bb, 0, bGNSS, yy, bb.Length)
                yy += bb.Length

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ConvertGNSSDataToArray")
        End Try
        Return bGNSS
    End Function

    ''' <summary>
    ''' Needs at least 36 bytes from startIndex and otherwise returns False without touching any
    ''' field. Coordinates are read back as millionths, so 22500000 yields 22.5.
    ''' </summary>
    Public Function FromBytes(ByVal data() As Byte, Optional ByVal startIndex As Integer = 0) As Boolean
        Try
            Dim yy As Integer = startIndex
            If data.Length < 36 + startIndex Then
                Return False
            End If
            With Me
                .IsEncrypt = data(yy)
                yy += 1

                ' The helper takes the index by value, so the cursor is moved past the seven date
                ' bytes here.
                .RecDate = GetDateForGnssData(data, yy)
                yy += 7

                .lng = ModulePacket.GetInt32FromByteArray(data, yy) / 1000000.0
                yy += 4

                .Lat = ModulePacket.GetInt32FromByteArray(data, yy) / 1000000.0
                yy += 4

                .Vec1 = ModulePacket.GetShortFromByteArray(data, yy)
                yy += 2

                .Vec2 = ModulePacket.GetShortFromByteArray(data, yy)
                yy += 2

                .Vec3 = ModulePacket.GetDWordFromByte(data, yy)
                yy += 4

                .Direction = ModulePacket.GetShortFromByteArray(data, yy)
                yy += 2

                .Altitude = ModulePacket.GetShortFromByteArray(data, yy)
                yy += 2

                .VehicleState = ModulePacket.GetDWordFromByte(data, yy)
                yy += 4

                .AlarmState = ModulePacket.GetDWordFromByte(data, yy)
                yy += 4

            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetGnssData" & BitConverter.ToString(data))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads day, month, a two-byte year (high byte first), hour, minute and second. An impossible
    ''' combination such as month 0 makes the Date constructor throw. The error is logged and
    ''' Nothing, the default Date value, is returned, so FromBytes still reports success.
    ''' </summary>
    Private Function GetDateForGnssData(ByVal data() As Byte, i As Integer) As Date
        Try
            Dim dt As Date = Now
            Dim y, mon, d, h, m, s As Int16
            d = data(i)
            i += 1
            mon = data(i)
            i += 1
            y = data(i)
            i += 1
            y = (y << 8) + data(i)
            i += 1
            h = data(i)
            i += 1
            m = data(i)
            i += 1
            s = data(i)
            dt = New Date(y, mon, d, h, m, s)
            Return dt
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetDateForGnssData")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the fix into a ClassSendMsg, with Vec1 used as speed and Vec3 as distance. Vec2,
    ''' IsEncrypt and both state words are not carried over. The GPS-validity flag gets the same
    ''' value on every call.
    ''' </summary>
    Public Function ToSendMsg(tid As String, vno As String) As ClassSendMsg
        Dim send As New ClassSendMsg
        With Me
            send.altitude = .Altitude
            send.MyRecAngel = .Direction
            send.MyRecLatitude = .Lat
            send.MyRecLongtitude = .lng
            send.MyRecDate = .RecDate
            send.MyRecSpeed = .Vec1
            send.Distance = .Vec3
            send.MyTerminalID = tid
            send.Vno = vno
            send.IsValideGpsInfo = EnumIsValideGps.高精度
        End With
        Return send
    End Function
End Class

''' <summary>
''' Generic platform message: a 2-byte sub type, a 4-byte length, then that many payload bytes, with
''' the length checked against the rest of mc.Msgbody before copying.
''' </summary>
Public Class ClassGBPlatFormMsg
    Public Function FromBytes(ByVal mc As MsgContentPlatform) As Boolean
        Try
            With Me
                Dim startIndex As Integer = 0
                .SubDataType = ModulePacket.GetShortFromByteArray(mc.Msgbody, startIndex)
                startIndex += 2
                .SubDataLen = ModulePacket.GetInt32FromByteArray(mc.Msgbody, startIndex)
                startIndex += 4

                If .SubDataLen > mc.Msgbody.Length - startIndex Then
                    Throw New ArgumentOutOfRangeException("SubDataLen")
                End If
                Dim b(.SubDataLen - 1) As Byte
                Array.Copy(mc.Msgbody, startIndex, b, 0, b.Length)
                .SubData = b
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_PlatForm_MSG" & BitConverter.ToString(mc.Msgbody))
        End Try
        Return False
    End Function

    Public Property SubDataType As GBUpPlatformSubDataType

    Public Property SubDataLen As UInt32

    Public Property SubData As Byte()

End Class

Public Class ClassGBPlatFormMsgBody

    Public Property InfoID As UInt32

    Public Property InfoLen As UInt32

    Public Property Info As String

    Public Property ObjectType As EnumGBUpPlatFormMsgPostQueryACKObjectType

    Public Property ObjectID As String

    ''' <summary>
    ''' Layout: 1-byte object type, 12-byte object ID string, 4-byte info ID, 4-byte length, then
    ''' the Info text of that length starting at offset 21. Any error is logged with a hex dump of
    ''' data and yields False.
    ''' </summary>
    Public Function FromBytes(ByVal data() As Byte) As Boolean
        Try
            With Me
                Dim startIndex As Integer = 0

                .ObjectType = data(startIndex)
                startIndex += 1

                .ObjectID = ModulePacket.GetStringFromByteArray(data, 12, startIndex)
                startIndex += 12

                .InfoID = ModulePacket.GetDWordFromByte(data, startIndex)
                startIndex += 4
                .InfoLen = ModulePacket.GetInt32FromByteArray(data, startIndex)
                startIndex += 4
                .Info = ModulePacket.GetStringFromByteArray(data, .InfoLen, startIndex)
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "Batch_Slave_Rec_Down_PlatForm_MSG_Post_Query_Req" & BitConverter.ToString(data))
        End Try
        Return False
    End Function
End Class
End Namespace
