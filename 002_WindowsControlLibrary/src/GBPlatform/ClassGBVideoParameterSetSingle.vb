' Builds a per-channel video parameter message: a list of detail records is serialized behind a
' one-byte count of the records. Add and Clear manage the list, and channelCount is always derived
' from it rather than stored. ToBytes sizes its buffer assuming each detail returns exactly 21
' bytes, which the detail layout fills exactly.
Namespace GBPlatform
Public Class ClassGBVideoParameterSetSingle
    ''' <summary>
    ''' CByte throws OverflowException once the list holds more than 255 details.
    ''' </summary>
    Public ReadOnly Property channelCount As Byte
        Get
            Return CByte(parameterSetList.Count)
        End Get
    End Property

    Public ReadOnly Property parameterSetList As System.Collections.Generic.List(Of ClassGBVideoParameterSetSingleDetail) = New System.Collections.Generic.List(Of ClassGBVideoParameterSetSingleDetail)()
    Public Sub Add(ByVal sd As ClassGBVideoParameterSetSingleDetail)
        parameterSetList.Add(sd)
    End Sub
    Public Sub Clear()
        parameterSetList.Clear()
    End Sub


    Public Function ToBytes() As Byte()
        Dim sendBuf As Byte()
        ' One count byte plus 21 per detail: two details give 1 + 42 = 43 bytes, and an empty list
        ' gives a single zero byte.
        ReDim sendBuf(0 To 1 + channelCount * 21 - 1)

        Dim index As Int32 = 0
        sendBuf(index) = channelCount
        index += 1
        ' Details are emitted in list order, which is the order Add was called.
        For Each sd As ClassGBVideoParameterSetSingleDetail In parameterSetList
            Dim bytes() As Byte = sd.ToBytes()
            Array.Copy(bytes, 0, sendBuf, index, bytes.Length)
            index += bytes.Length
        Next
        Return sendBuf
    End Function
End Class

''' <summary>
''' Holds one channel's settings. Unlike the plain parameter set it leads with the logical channel
''' byte and has no sound flag, so it still comes to 21 bytes.
''' </summary>
Public Class ClassGBVideoParameterSetSingleDetail
    '实时码流设置
    '1 code stream type
    Public Property logicalChannelID As EnumGBAVLogicalChannelID
    '2 encoder type
    Public Property realStreamEncodeMode As EnumGBVideoRealStreamEncodeMode
    '3 enoder resolution
    Public Property realStreamResolution As EnumGBVideoRealStreamResolution

    '5 frame interval
    Public Property realStreamMainFrameInterval As Int16

    '6 frame rate
    Public Property realStreamDstFrameRate As Byte
    '7 Target bit rate
    Public Property realStreamDstEnCodeRate As Int32

    '存储码流设置；
    '8 Code stream type
    '9 Encoder type
    Public Property storeStreamEncodeMode As EnumGBVideoRealStreamEncodeMode
    '10 enoder resolution
    Public Property storeStreamResolution As EnumGBVideoRealStreamResolution

    '12 frame interval
    Public Property storeStreamMainFrameInterval As Int16

    '13 frame rate
    Public Property storeStreamDstFrameRate As Byte
    '14 Target bit rate
    Public Property storeStreamDstEncodeRate As Int32

    '15 OSD display label
    Public Property osdLabelCascadeSet As New ClassGBVideoOSDLabelSet

    Public Function ToBytes() As Byte()
        ' Layout: channel at 0, real-time block at 1–9, stored-stream block at 10–18, OSD value at
        ' 19–20; the buffer is filled exactly.
        Dim sendBuf(0 To 20) As Byte
        Dim index As Int32 = 0

        sendBuf(index) = logicalChannelID

        index += 1

        sendBuf(index) = realStreamEncodeMode
        index += 1
        sendBuf(index) = realStreamResolution
        index += 1

        Dim tmpBytes() As Byte = ConvertShortToArray(realStreamMainFrameInterval)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        sendBuf(index) = realStreamDstFrameRate
        index += 1

        tmpBytes = ConvertInt32ToArray(realStreamDstEnCodeRate)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        '-------------------存储码流设置
        sendBuf(index) = storeStreamEncodeMode
        index += 1
        sendBuf(index) = storeStreamResolution
        index += 1

        tmpBytes = ConvertShortToArray(storeStreamMainFrameInterval)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        sendBuf(index) = storeStreamDstFrameRate
        index += 1

        tmpBytes = ConvertInt32ToArray(storeStreamDstEncodeRate)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        ' The nested label set is sent as the 16-bit value its ToShort returns.
        tmpBytes = ConvertShortToArray(osdLabelCascadeSet.ToShort)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        Return sendBuf
    End Function

End Class
End Namespace
