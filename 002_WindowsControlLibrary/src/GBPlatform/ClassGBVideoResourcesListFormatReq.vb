' Describes one entry of an audio/video resource list query and converts it to and from bytes in
' three layouts. These are 24 bytes with 6-byte BCD times, 28 bytes with 8-byte UTC times, and a
' 20-byte playback layout that is only parsed. The two alarm-flag objects share one 64-bit field
' on the wire, video alarms in the upper 32 bits and position alarms in the lower. Each parser has
' an overload that first copies a fixed-size window from a larger buffer at a start offset. All
' members are overridable so the result subclass can append a file size.
Namespace GBPlatform
Public Class ClassGBVideoResourcesListFormatReq
    Public Property logicalChannelID As Byte
    ''' <summary>
    ''' Both times default to the moment the object is created.
    ''' </summary>
    Public Property startTime As Date = Now
    Public Property endTime As Date = Now
    ' 报警标志，部标文档2.04-8.1.11
    Public Property positionAlertFlag As New ClassGBPositionAlert
    Public Property videoAlertFlag As New ClassGBVideoAlert
    ' 音视频资源类型，部标文档2.04-8.1.11
    Public Property resourceType As EnumGBVideoResourceType
    ' 码流类型，部标文档2.04-8.1.11
    Public Property codeStreamType As EnumGBVideoResourceCodeStreamType
    Public Property memoryType As EnumGBVideoResourceMemoryType

    Public Overridable Function ToBytes() As Byte()
        ' 24 bytes: channel 1, two BCD times 12, alarm flags 8, then resource type, stream type
        ' and storage type.
        Dim bytes(0 To 23) As Byte
        Dim index As Int32 = 0

        bytes(index) = logicalChannelID
        index += 1

        Dim tmpBytes() As Byte = ConvertDateToBcd(startTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        tmpBytes = ConvertDateToBcd(endTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        Dim alertFlag As UInt64
        alertFlag = CType(videoAlertFlag.ToInt32, ULong)

        ' For example, video flags 0x1 and position flags 0x2 give 0x0000000100000002.
        alertFlag = alertFlag << 32
        alertFlag = CULng(alertFlag + positionAlertFlag.ToInt)


        tmpBytes = ConvertLongToArray(alertFlag)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        bytes(index) = resourceType
        index += 1

        bytes(index) = codeStreamType
        index += 1

        bytes(index) = memoryType
        Return bytes
    End Function

    Public Overridable Function ToBytesUtc() As Byte()
        ' Same field order as ToBytes but with 8-byte UTC times, so 1 + 16 + 8 + 3 = 28 bytes.
        Dim bytes(0 To 27) As Byte
        Dim index As Int32 = 0

        bytes(index) = logicalChannelID
        index += 1

        Dim tmpBytes() As Byte = ConvertDateToUtcBytes(startTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        tmpBytes = ConvertDateToUtcBytes(endTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        Dim alertFlag As UInt64
        alertFlag = CType(videoAlertFlag.ToInt32, ULong)

        alertFlag = alertFlag << 32
        alertFlag = CULng(alertFlag + positionAlertFlag.ToInt)


        tmpBytes = ConvertLongToArray(alertFlag)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        bytes(index) = resourceType
        index += 1

        bytes(index) = codeStreamType
        index += 1

        bytes(index) = memoryType
        Return bytes
    End Function

#Region ""
    Public Overridable Function FromBytes(ByVal recBytes() As Byte, ByVal startIndex As Int32) As Boolean
        Dim tmpBytes(0 To 23) As Byte

        ' Array.Copy throws ArgumentException when fewer than 24 bytes follow startIndex, so the
        ' False path below is reached only by the single-argument call.
        Array.Copy(recBytes, startIndex, tmpBytes, 0, tmpBytes.Length)
        Return FromBytes(tmpBytes)
    End Function

    Public Overridable Function FromBytes(ByVal recBytes() As Byte) As Boolean
        ' On a short buffer no property is changed.
        If recBytes.Length < 24 Then
            Return False
        End If
        Dim index As Int32 = 0
        logicalChannelID = CType(recBytes(index), Byte)
        index += 1
        startTime = GetDateFromBCDStrYYMMDDHHmmss(recBytes, index)
        index += 6
        endTime = GetDateFromBCDStrYYMMDDHHmmss(recBytes, index)
        index += 6
        ' Alarm flags start at offset 13, after the channel byte and two 6-byte times.
        Dim alertFlag As UInt64 = GetLongFromByte(recBytes, index)

        ' BitConverter.GetBytes yields the host byte order. On a little-endian host offset 0 holds
        ' the low half (position alarms) and offset 4 the high half (video alarms), mirroring how
        ' ToBytes combines them.
        positionAlertFlag.FromInt(BitConverter.ToInt32(BitConverter.GetBytes(alertFlag), 0)) 'UInt32
        videoAlertFlag.FromInt32(BitConverter.ToInt32(BitConverter.GetBytes(alertFlag), 4))

        index += 8

        resourceType = CType(recBytes(index), EnumGBVideoResourceType)
        index += 1

        codeStreamType = CType(recBytes(index), EnumGBVideoResourceCodeStreamType)
        index += 1


        memoryType = CType(recBytes(index), EnumGBVideoResourceMemoryType)
        Return True
    End Function

    Public Overridable Function FromBytesUtc(ByVal recBytes() As Byte, ByVal startIndex As Int32) As Boolean
        Dim tmpBytes(0 To 27) As Byte

        Array.Copy(recBytes, startIndex, tmpBytes, 0, tmpBytes.Length)
        Return FromBytesUtc(tmpBytes)
    End Function

    Public Overridable Function FromBytesUtc(ByVal recBytes() As Byte) As Boolean
        If recBytes.Length < 27 Then
            Return False
        End If
        ' Reads the 28-byte layout of ToBytesUtc: dates at offsets 1 and 9, alarm flags at 17, the
        ' three type bytes at 25–27.
        Dim index As Int32 = 0
        logicalChannelID = CType(recBytes(index), Byte)
        index += 1
        startTime = GetDateFromUtc(recBytes, index)
        index += 8
        endTime = GetDateFromUtc(recBytes, index)
        index += 8
        Dim alertFlag As UInt64 = GetLongFromByte(recBytes, index)

        positionAlertFlag.FromInt(BitConverter.ToInt32(BitConverter.GetBytes(alertFlag), 0)) 'UInt32
        videoAlertFlag.FromInt32(BitConverter.ToInt32(BitConverter.GetBytes(alertFlag), 4))

        index += 8

        resourceType = CType(recBytes(index), EnumGBVideoResourceType)
        index += 1

        codeStreamType = CType(recBytes(index), EnumGBVideoResourceCodeStreamType)
        index += 1


        memoryType = CType(recBytes(index), EnumGBVideoResourceMemoryType)
        Return True
    End Function

    ' 根据Video资源列表查询结果中的记录方式播放，部标文档2.04-8.1.1
    Public Overridable Function FromBytesPlayBack(ByVal recBytes() As Byte, ByVal startIndex As Int32) As Boolean
        Dim tmpBytes(0 To 19) As Byte

        Array.Copy(recBytes, startIndex, tmpBytes, 0, tmpBytes.Length)
        Return FromBytesPlayBack(tmpBytes)
    End Function

    ''' <summary>
    ''' The playback layout puts the three type bytes right after the channel, ahead of two 8-byte
    ''' UTC times: 1 + 3 + 16 = 20 bytes. Alarm flags are left as they were.
    ''' </summary>
    Public Overridable Function FromBytesPlayBack(ByVal recBytes() As Byte) As Boolean
        If recBytes.Length < 20 Then
            Return False
        End If
        Dim index As Int32 = 0
        logicalChannelID = CType(recBytes(index), Byte)
        index += 1

        ' 音视频资源类型，部标文档2.04-8.1.11
        resourceType = CType(recBytes(index), EnumGBVideoResourceType)
        index += 1
        ' 码流类型，部标文档2.04-8.1.11
        codeStreamType = CType(recBytes(index), EnumGBVideoResourceCodeStreamType)
        index += 1
        memoryType = CType(recBytes(index), EnumGBVideoResourceMemoryType)
        index += 1

        startTime = GetDateFromUtc(recBytes, index)
        index += 8

        endTime = GetDateFromUtc(recBytes, index)
        index += 8
        Return True
    End Function
#End Region

End Class
End Namespace
