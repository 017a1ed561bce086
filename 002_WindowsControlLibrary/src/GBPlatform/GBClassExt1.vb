' Three classes turn fixed binary layouts into typed properties with FromBytes, rebuild the same
' layout with ToBytes, and print the values as a comma list with ToString. A fourth class wraps a
' body in an ID byte, a length byte and the body bytes. Each method reads or writes fields in a
' fixed order, moving an offset forward by each field's width: 1 for a byte, 2 for a word and 4
' for a dword. The three parsing classes catch errors, log them as critical and return False or
' Nothing instead of throwing.
Namespace GBPlatform
    '''<summary>
    ''超速报警附加信息
    '''</summary>
    Public Class ClassGBOverSpeedExtInfo
        '位置类型
        Public Property AlertPosType As EnumGBOverSpeedExtAlertType
        '区域或线路ID
        Public Property RegionID As Integer
        ''' <summary>
        ''' Reads the type byte at offset 0. The four-byte ID at offset 1 is read only when the type
        ''' differs from 无特定位置, so a one-byte body is enough for that type, and RegionID then keeps
        ''' its earlier value.
        ''' </summary>
        Public Function FromBytes(body As Byte()) As Boolean
            Try
                Dim offset As Integer = 0
                With Me
                    .AlertPosType = body(offset)
                    offset += 1
                    If .AlertPosType <> EnumGBOverSpeedExtAlertType.无特定位置 Then
                        .RegionID = GetDWordFromByte(body, offset)
                    End If
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "GetOverSpeedExtInfo_ FromBytes")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Mirrors FromBytes: it returns one byte for 无特定位置 and five bytes otherwise. For example,
        ''' any other type with RegionID 7 gives the type byte followed by ConvertInt32ToArray(7) at
        ''' offset 1.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Try
                Dim data = New Byte(0) {}
                Dim dataBytes As Byte()
                Dim offset As Integer = 0
                With Me
                    data(offset) = .AlertPosType
                    offset += 1
                    If .AlertPosType <> EnumGBOverSpeedExtAlertType.无特定位置 Then
                        ' Grows the buffer before the copy so the four ID bytes fit after the type
                        ' byte, because Array.Copy throws if the target is too short.
                        Array.Resize(data, data.Length + 4)
                        dataBytes = ConvertInt32ToArray(.RegionID)
                        Array.Copy(dataBytes, 0, data, offset, dataBytes.Length)
                    End If
                End With
                Return data
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "GetOverSpeedExtInfo_ ToBytes")
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Prints the numeric type, then the ID, so type value 1 with ID 7 gives "1,7". RegionID is
        ''' printed even when the type carries none.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Return CByte(.AlertPosType) & "," & .RegionID
            End With
        End Function
    End Class
    ''' <summary>
    ''区域道路报警附加信息
    ''' </summary>
    Public Class ClassGBRegionRoadAlertExt
        '报警位置类型
        Public Property AlertPosType As EnumGBOverSpeedExtAlertType
        '区域线路ID
        Public Property RegionID As Integer
        '区域方向
        Public Property RegionDirection As EnumInOutZoneDirection
        '解析消息体
        Public Function FromBytes(body As Byte()) As Boolean
            ' Unlike the overspeed class, every field is read regardless of type: type at offset
            ' 0, ID at offsets 1 to 4, direction at offset 5. A body shorter than six bytes fails
            ' through the catch.
            Try
                With Me
                    Dim offset As Integer = 0
                    .AlertPosType = body(offset)
                    offset += 1
                    .RegionID = GetDWordFromByte(body, offset)
                    offset += 4
                    .RegionDirection = body(offset)
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "ClassGBRegionRoadAlertExt_FromBytes")
            End Try
            Return False
        End Function
        '打包二进制数据
        Public Function ToBytes() As Byte()
            Try
                ' Six slots, one type byte, four ID bytes and one direction byte, match the
                ' offsets FromBytes reads.
                Dim data = New Byte(5) {}
                Dim dataBytes As Byte()
                With Me
                    Dim offset As Integer = 0
                    data(offset) = .AlertPosType
                    offset += 1
                    dataBytes = ConvertInt32ToArray(.RegionID)
                    Array.Copy(dataBytes, 0, data, offset, dataBytes.Length)
                    offset += 4
                    data(offset) = .RegionDirection
                End With
                Return data
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "ClassGBRegionRoadAlertExt_ToBytes")
            End Try
            Return Nothing
        End Function
        Public Overrides Function ToString() As String
            With Me
                ' The text order is type, direction, ID, which differs from the byte order of the
                ' layout.
                Return CByte(.AlertPosType) & "," & CByte(.RegionDirection) & "," & .RegionID
            End With
        End Function
    End Class
    ''' <summary>
    ''行驶时间报警附加信息
    ''' </summary>
    Public Class ClassGBRoadDriveTimeExt
        '路段ID
        Public Property RegionID As Integer
        '路段行驶时间
        Public Property DriveTime As UInt16
        '结果
        Public Property Result As EnumGBDriveTimeResult
        ''' <summary>
        ''' Seven-byte layout: ID at offsets 0 to 3, drive time at offsets 4 to 5, result at offset
        ''' 6. Reading body(6) fails on any shorter body, and the catch then returns False.
        ''' </summary>
        Public Function FromBytes(body As Byte()) As Boolean
            Try
                With Me
                    Dim offset As Integer = 0
                    .RegionID = GetDWordFromByte(body, offset)
                    offset += 4
                    .DriveTime = GetWordFromByte(body, offset)
                    offset += 2
                    .Result = body(offset)
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "GetRoadDriveTime_ FromBytes")
            End Try
            Return False
        End Function
        Public Function ToBytes() As Byte()
            Try
                ' Seven slots, four for the ID, two for the time and one for the result, the same
                ' widths FromBytes advances by.
                Dim data = New Byte(6) {}
                Dim dataBytes As Byte()
                With Me
                    Dim offset As Integer = 0
                    dataBytes = ConvertInt32ToArray(.RegionID)
                    Array.Copy(dataBytes, 0, data, offset, dataBytes.Length)
                    offset += 4
                    dataBytes = ConvertShortToArray(.DriveTime)
                    Array.Copy(dataBytes, 0, data, offset, dataBytes.Length)
                    offset += 2
                    data(offset) = .Result
                End With
                Return data
            Catch ex As Exception
                My.Application.Log.WriteException(ex, System.Diagnostics.TraceEventType.Critical, "GetRoadDriveTime _ToBytes")
            End Try
            Return Nothing
        End Function
        Public Overrides Function ToString() As String
            With Me
                ' The text order is time, ID, result, not the byte order.
                Return CUInt(.DriveTime) & "," & .RegionID & "," & CByte(.Result)
            End With
        End Function
    End Class

    Public Class ClassExtPositionInfoMsg
        Public Sub New()
        End Sub
        ''' <summary>
        ''' When len is 4, msg goes through ConvertInt32ToArray; any other len uses
        ''' ConvertShortToArray. The array sized from len is replaced by the conversion result, so
        ''' the body length comes from the conversion. A len outside 0 to 255 cannot be stored in
        ''' the Byte ExtInfoLength.
        ''' </summary>
        Public Sub New(msgId As EnumGBExtInfoIDEnum, len As Integer, msg As Integer)
            With Me
                .ExtInfoID = msgId
                .ExtInfoLength = len
                Dim bytes As Byte() = New Byte(len - 1) {}
                If len = 4 Then
                    bytes = ConvertInt32ToArray(msg)
                Else
                    bytes = ConvertShortToArray(msg)
                End If
                .ExtInfoBody = bytes
            End With
        End Sub

        Public Property ExtInfoID As EnumGBExtInfoIDEnum
        Public Property ExtInfoLength As Byte
        ''' <summary>
        ''' Starts as an empty array, so ToBytes on a default-built instance returns only the two
        ''' header bytes.
        ''' </summary>
        Public Property ExtInfoBody() As Byte() = New Byte() {}

        '打包二进制数据
        Public Function ToBytes() As Byte()
            ' Output is the ID byte, the length byte, then the body. The length byte is written as
            ' stored and is not recomputed, so a dword entry gives the ID, 4, and four body bytes.
            Dim data = New Byte((2 + ExtInfoBody.Length) - 1) {}
            Dim offset As Integer = 0
            data(offset) = ExtInfoID
            offset += 1
            data(offset) = ExtInfoLength
            offset += 1
            Array.Copy(ExtInfoBody, 0, data, offset, ExtInfoBody.Length)
            Return data
        End Function
    End Class
End Namespace
