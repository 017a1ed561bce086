' Holds one basic position record and converts it to and from a fixed 28-byte layout: alarm flags,
' status, latitude and longitude as 4-byte values, then elevation, speed and direction as 2-byte
' values, then a 6-byte BCD time. FromBytes and ToBytes walk the same field order and widths, so a
' change to one must be mirrored in the other. Weight sensor readings are kept in a separate list
' filled through AddWeightF3, which is not part of the byte layout. A small sensor class holds
' each reading.
Namespace GBPlatform
''' <summary>
''' 基本定位信息
''' </summary>
Public Class ClassGBBasicPositionInfo


    ''' <summary>
    ''' Filling the strings and nested objects here lets ToString work on a record that FromBytes
    ''' has not yet filled.
    ''' </summary>
    Public Sub New()
        SimCard = String.Empty
        DateBCD = String.Empty
        AlertFlag = New ClassGBPositionAlert
        Status = New ClassGBPositionStatus


    End Sub

    ''' <summary>
    ''' Reads fields in order from offset 0, moving the index by each field's width. The SIM string
    ''' is stored as given. Any exception is logged and False is returned, for example when the body
    ''' is shorter than 28 bytes. Fields set before the failure keep their new values.
    ''' </summary>
    Public Overridable Function FromBytes(ByVal body() As Byte, ByVal sc As String, ByVal is24bitLoadOn As Boolean) As Boolean
        Try
            Dim index As Integer = 0 '基本导航数据在消息体中开始的偏移量

            With Me
                Dim positionAlert As New ClassGBPositionAlert
                positionAlert.FromInt(ModulePacket.GetDWordFromByte(body, index))
                .AlertFlag = positionAlert
                index += 4

                '状态
                Dim positionStatus As New ClassGBPositionStatus
                ' The unsigned dword is widened to Long so the top bit is kept. It is decoded
                ' together with the 24-bit load flag.
                positionStatus.FromLong(CLng(ModulePacket.GetDWordFromByteUlong(body, index)), is24bitLoadOn)
                .Status = positionStatus
                index += 4
                .Lat = ModulePacket.GetDWordFromByte(body, index)
                index += 4
                .Lng = ModulePacket.GetDWordFromByte(body, index)
                index += 4


                .Elevation = ModulePacket.GetWordFromByte(body, index)
                index += 2

                .Speed = ModulePacket.GetWordFromByte(body, index)
                index += 2
                .Angle = ModulePacket.GetWordFromByte(body, index)
                index += 2
                ' The BCD time is the last field, at offset 4+4+4+4+2+2+2 = 22, so the index is
                ' not moved after it.
                .DateBCD = ModulePacket.GetDateBCDStr(body, 6, index)
                .SimCard = sc

            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetBasicPosition")

        End Try
        Return False
    End Function

    ''' <summary>
    ''' 位置信息序列化
    ''' </summary>
    Public Function ToBytes() As Byte()
        Try
            Dim index As Integer = 0
            ' The length is 28 bytes, and the upper bound is 27 because VB array bounds are
            ' inclusive.
            Dim rByte = New Byte(4 + 4 + 4 + 4 + 2 + 2 + 2 + 6 - 1) {}
            With Me
                Dim tempByteArray = ModulePacket.ConvertInt32ToArray(.AlertFlag.ToInt) '报警标志
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 4

                '状态
                tempByteArray = ModulePacket.ConvertInt32ToArray(.Status.GetPositionStatus) '状态
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 4

                tempByteArray = ModulePacket.ConvertInt32ToArray(.Lat) '纬度
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 4

                tempByteArray = ModulePacket.ConvertInt32ToArray(.Lng) '经度
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 4

                tempByteArray = ModulePacket.ConvertShortToArray(.Elevation) '海拔
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 2

                tempByteArray = ModulePacket.ConvertShortToArray(.Speed) '速度
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 2

                tempByteArray = ModulePacket.ConvertShortToArray(.Angle) '方向
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)
                index += 2

                ' Copied at offset 22. If DateBCD yields more than 6 bytes, Array.Copy throws and
                ' the method returns Nothing. If it yields fewer, the trailing bytes stay zero.
                tempByteArray = ModulePacket.GetBCDArray(.DateBCD)
                Array.Copy(tempByteArray, 0, rByte, index, tempByteArray.Length)

            End With


            Return rByte
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ConvertPositionToBytes")
        End Try
        ' Callers must check for Nothing before sending the result.
        Return Nothing
    End Function

    Public Property SimCard As String

    Public Property AlertFlag As ClassGBPositionAlert
    Public Property Status As ClassGBPositionStatus

    Public Property Lat As Int32
    Public Property Lng As Int32
    Public Property Elevation As UInt16
    Public Property Speed As UInt16
    Public Property Angle As UInt16

    Public Property DateBCD As String

    ''' <summary>
    ''' Starts empty for each instance. It is not cleared by FromBytes.
    ''' </summary>
    Public Property weightF3 As New List(Of ClassWeightSensor)

    ''' <summary>
    ''' Sums every sensor's weight, so 1.5 and 2.25 give 3.75. An empty list gives 0.
    ''' </summary>
    Public Function GetWeightF3() As Decimal
        If weightF3.Count > 0 Then
            Return weightF3.Select(Function(ws) ws.weight).Sum
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Only the first sensor's load state counts. When there are no sensors, 反转 is returned.
    ''' </summary>
    Public Function GetLoadStatus() As EnumLoadOnState
        If weightF3.Count > 0 Then
            Return weightF3(0).loadStatus
        End If
        Return EnumLoadOnState.反转
    End Function
    Public Sub AddWeightF3(sensorID As Byte, loadStatus As EnumLoadOnState, weight As Decimal, ad As Decimal)
        Dim ws As New ClassWeightSensor()
        With ws
            .sensorId = sensorID
            .loadStatus = loadStatus
            .weight = weight
            .ad = ad
        End With
        Me.weightF3.Add(ws)
    End Sub
    ''' <summary>
    ''' Joins the fields with commas and ends with a trailing comma. The order here differs from the
    ''' byte layout.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return .AlertFlag.ToString &
                "," &
                .Angle &
                "," &
                .DateBCD &
                "," &
                .Elevation &
                "," &
                .Lat &
                "," &
                .Lng &
                "," &
                .SimCard &
                "," &
                .Speed &
                "," &
                .Status.ToString & ","
        End With
    End Function

    ''' <summary>
    ''' Same text as ToString, except the alarm part uses its trace form.
    ''' </summary>
    Public Function ToStringTrace() As String
        With Me
            Return .AlertFlag.ToStringTrace &
                "," &
                .Angle &
                "," &
                .DateBCD &
                "," &
                .Elevation &
                "," &
                .Lat &
                "," &
                .Lng &
                "," &
                .SimCard &
                "," &
                .Speed &
                "," &
                .Status.ToString & ","
        End With

    End Function

End Class


''' <summary>
''' One sensor's reading as added by AddWeightF3.
''' </summary>
Public Class ClassWeightSensor
    Public Property ad As Decimal
    Public Property weight As Decimal
    Public Property loadStatus As EnumLoadOnState
    Public Property sensorId As Byte


    ''' <summary>
    ''' The ad value is left out of this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return String.Format("loadStatus:{0}, sensorId:{1},weight:{2}", .loadStatus, .sensorId, .weight)
        End With
    End Function
End Class
End Namespace
