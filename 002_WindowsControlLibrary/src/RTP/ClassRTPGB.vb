' Models a framed media packet that reuses RTP-style flag bytes but adds a fixed 4-byte marker, a
' BCD SIM number, a logical channel and a type/split byte, and converts it to and from raw bytes.
' FromBytes checks the marker, then reads fields in wire order. Which optional sections follow
' depends on dataType: an 8-byte dateFlag for every type except 透传数据, and two interval words only
' for I, P and B video frames. ToBytes writes the same layout, growing the array section by
' section, and ends with a 2-byte length and the body. Errors are caught and logged, giving False
' or Nothing.
Namespace RTP
    Public Class ClassRTPGB
        ''' <summary>
        ''' This field is public and mutable, and both FromBytes and ToBytes read it. Changing it
        ''' therefore changes which packets are accepted and what every serialized packet starts
        ''' with. FromBytes compares exactly four entries.
        ''' </summary>
        Public frameHeadFlagArr() As Byte = {&H30, &H31, &H63, &H64}

        Private dataBodyValue() As Byte
        Private lastFrameIntervalValue As UInt16
        Private lastIFrameIntervalValue As UInt16
        Private dateFlagValue As UInt64
        Private splitFlagValue As GBPlatform.EnumGBVideoSplitFlag
        Private dataTypeValue As GBPlatform.EnumGBVideoDataType
        Private logicalChannelIDValue As GBPlatform.EnumGBAVLogicalChannelID
        Private simCardValue As String
        Private packetSeqValue As UInt16
        Private ptFlagValue As Byte
        Private mFlagValue As Byte
        ''' <summary>
        ''' Same defaults as ClassRTP (v=2, cc=1). Here cc is carried only as bits; no CSRC list is
        ''' parsed or written.
        ''' </summary>
        Private ccFlagValue As Byte = 1
        Private xFlagValue As Byte = 0
        Private pFlagValue As Byte = 0
        Private vFlagValue As Byte = 2

        ''' <summary>
        ''' An empty body and empty SIM string keep dataLen, ToBytes and ToString free of Nothing.
        ''' </summary>
        Public Sub New()
            With Me
                .dataBody = {}
                .simCard = ""
            End With
        End Sub

        Public Property dataBody() As Byte()
            Get
                Return dataBodyValue
            End Get
            Set(ByVal value() As Byte)
                dataBodyValue = value
            End Set
        End Property

        ''' <summary>
        ''' Derived from the body rather than stored. The implicit narrowing to UInt16 throws an
        ''' OverflowException for bodies over 65535 bytes.
        ''' </summary>
        Public ReadOnly Property dataLen() As UInt16
            Get
                Return dataBody.Length
            End Get
        End Property

        Public Property lastFrameInterval() As UInt16
            Get
                Return lastFrameIntervalValue
            End Get
            Set(ByVal value As UInt16)
                lastFrameIntervalValue = value
            End Set
        End Property

        Public Property lastIFrameInterval() As UInt16
            Get
                Return lastIFrameIntervalValue
            End Get
            Set(ByVal value As UInt16)
                lastIFrameIntervalValue = value
            End Set
        End Property

        Public Property dateFlag() As UInt64
            Get
                Return dateFlagValue
            End Get
            Set(ByVal value As UInt64)
                dateFlagValue = value
            End Set
        End Property

        Public Property splitFlag() As GBPlatform.EnumGBVideoSplitFlag
            Get
                Return splitFlagValue
            End Get
            Set(ByVal value As GBPlatform.EnumGBVideoSplitFlag)
                splitFlagValue = value
            End Set
        End Property

        Public Property dataType() As GBPlatform.EnumGBVideoDataType
            Get
                Return dataTypeValue
            End Get
            Set(ByVal value As GBPlatform.EnumGBVideoDataType)
                dataTypeValue = value
            End Set
        End Property

        Public Property logicalChannelID() As GBPlatform.EnumGBAVLogicalChannelID
            Get
                Return logicalChannelIDValue
            End Get
            Set(ByVal value As GBPlatform.EnumGBAVLogicalChannelID)
                logicalChannelIDValue = value
            End Set
        End Property

        Public Property simCard() As String
            Get
                Return simCardValue
            End Get
            Set(ByVal value As String)
                simCardValue = value
            End Set
        End Property

        Public Property packetSeq() As UInt16
            Get
                Return packetSeqValue
            End Get
            Set(ByVal value As UInt16)
                packetSeqValue = value
            End Set
        End Property

        Public Property ptFlag() As Byte
            Get
                Return ptFlagValue
            End Get
            Set(ByVal value As Byte)
                ptFlagValue = value
            End Set
        End Property

        Public Property mFlag() As Byte
            Get
                Return mFlagValue
            End Get
            Set(ByVal value As Byte)
                mFlagValue = value
            End Set
        End Property

        Public Property ccFlag() As Byte
            Get
                Return ccFlagValue
            End Get
            Set(ByVal value As Byte)
                ccFlagValue = value
            End Set
        End Property

        Public Property xFlag() As Byte
            Get
                Return xFlagValue
            End Get
            Set(ByVal value As Byte)
                xFlagValue = value
            End Set
        End Property

        Public Property pFlag() As Byte
            Get
                Return pFlagValue
            End Get
            Set(ByVal value As Byte)
                pFlagValue = value
            End Set
        End Property

        Public Property vFlag() As Byte
            Get
                Return vFlagValue
            End Get
            Set(ByVal value As Byte)
                vFlagValue = value
            End Set
        End Property

        ''' <summary>
        ''' Returns False both for a marker mismatch (silently) and for a parse error (logged).
        ''' </summary>
        Public Function FromBytes(ByVal recBytes() As Byte) As Boolean
            Try
                If recBytes.Length < 4 Then
                    Return False
                End If
                Dim index As Integer = 0
                ' The first four bytes must equal frameHeadFlagArr. Any difference rejects the
                ' buffer before any property changes.
                For i As Integer = 0 To 3
                    If frameHeadFlagArr(i) <> recBytes(index) Then
                        Return False
                    End If
                    index += 1
                Next
                ' Byte 4 uses the same layout as ClassRTP byte 0: CC in bits 0-3, X in bit 4, P in
                ' bit 5, V in bits 6-7. Byte 5 is the marker in bit 7 plus a 7-bit payload type.
                Dim dataByte As Byte = recBytes(index)
                Dim shift As Integer = 0
                ccFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&HF)
                shift += 4 '包头标记
                xFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                pFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                vFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H3)
                shift += 2 '包头标记
                shift = 0
                index += 1
                dataByte = recBytes(index)
                mFlag = (dataByte >> (7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                ptFlag = (dataByte >> (0)) And Convert.ToByte(&H7F)
                shift += 7 '包头标记
                shift = 0
                index += 1

                packetSeq = GetWordFromByte(recBytes, index)
                index += 2
                ' Six BCD bytes hold 12 digits, the same digit count ToBytes packs.
                simCard = GetBCDStr(recBytes, 6, index)
                index += 6
                ' The raw byte goes into the enum with no range check, so channel numbers without
                ' a named member are kept as they are.
                logicalChannelID = recBytes(index)
                index += 1
                dataByte = recBytes(index)
                shift = 0
                ' Byte 15 packs splitFlag in the low nibble and dataType in the high nibble. For
                ' example, 0x35 gives split 5 and type 3.
                splitFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&HF)
                shift += 4 '包头标记
                dataType = (dataByte >> (shift And 7)) And Convert.ToByte(&HF)
                shift = 0
                index += 1
                ' dateFlag is present for every type except 透传数据, which moves the next field from
                ' offset 16 to offset 24.
                If dataType <> GBPlatform.EnumGBVideoDataType.透传数据 Then
                    dateFlag = GetLongFromByte(recBytes, index)
                    index += 8
                End If
                ' Only video I, P and B frames carry the two interval words, which moves the
                ' length field to offset 28.
                If dataType = GBPlatform.EnumGBVideoDataType.视频B帧 Or dataType = GBPlatform.EnumGBVideoDataType.视频I帧 Or dataType = GBPlatform.EnumGBVideoDataType.视频P帧 Then
                    lastIFrameInterval = GetWordFromByte(recBytes, index)
                    index += 2
                    lastFrameInterval = GetWordFromByte(recBytes, index)
                    index += 2

                End If

                ' This local hides the read-only dataLen property inside the method. The body
                ' length comes from the packet, not the buffer size, so trailing bytes are
                ' ignored. A length beyond the buffer makes Array.Copy throw into the catch. For
                ' example, a video frame with length 100 needs 30 + 100 = 130 bytes.
                Dim dataLen As Int16
                dataLen = GetShortFromByteArray(recBytes, index)
                index += 2
                Array.Resize(dataBody, dataLen)
                Array.Copy(recBytes, index, dataBody, 0, dataLen)
                Return True
            Catch ex As Exception
                ' Logged under the same tag text as ClassRTP, with the input shown in hex.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRTP_FromBytes" & BitConverter.ToString(recBytes))
            End Try
            Return False
        End Function

        Public Function ToBytes() As Byte()
            Try
                ' Sixteen bytes cover the fixed part: 4 marker, 2 flag bytes, 2 sequence, 6 BCD
                ' SIM, 1 channel and 1 type/split byte.
                Dim recBytes(15) As Byte
                Dim index As Integer = 0
                Array.Copy(frameHeadFlagArr, 0, recBytes, index, frameHeadFlagArr.Length)
                index += frameHeadFlagArr.Length
                Dim dataByte As Byte = 0
                Dim shift As Integer = 0
                ' As in ClassRTP, each flag must fit its bit width, and the checked Byte sum sends
                ' a total above 255 into the catch.
                dataByte = dataByte + (ccFlag << (shift And 7))
                shift += 4
                dataByte = dataByte + (xFlag << (shift And 7))
                shift += 1
                dataByte = dataByte + (pFlag << (shift And 7))
                shift += 1
                dataByte = dataByte + (vFlag << (shift And 7))
                recBytes(index) = dataByte
                index += 1
                recBytes(index) = (mFlag << 7) + ptFlag
                index += 1
                Dim temp = ConvertShortToArray(packetSeq)
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                ' The SIM string is converted as 12 BCD digits, two per byte. The offsets after it
                ' assume a 6-byte result, matching what FromBytes reads.
                temp = GetBCDArray(simCard, 12, "")
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                recBytes(index) = logicalChannelID
                index += 1
                ' dataType goes in the high nibble and splitFlag in the low one, so both must be
                ' below 16 to keep the byte decodable by FromBytes.
                recBytes(index) = (dataType << 4) + splitFlag
                index += 1
                ' Each optional section is appended by enlarging the array just before its copy.
                ' The conditions mirror those in FromBytes, so both sides agree on the layout.
                If dataType <> GBPlatform.EnumGBVideoDataType.透传数据 Then
                    ReDim Preserve recBytes(recBytes.Length + 8 - 1) ''不包含分包位
                    temp = ConvertLongToArray(dateFlag)
                    Array.Copy(temp, 0, recBytes, index, temp.Length)
                    index += temp.Length
                End If
                ' For I, P and B frames the two intervals follow dateFlag, with the last I-frame
                ' interval first.
                If dataType = GBPlatform.EnumGBVideoDataType.视频B帧 Or dataType = GBPlatform.EnumGBVideoDataType.视频I帧 Or dataType = GBPlatform.EnumGBVideoDataType.视频P帧 Then
                    ReDim Preserve recBytes(recBytes.Length + 4 - 1) ''不包含分包位
                    temp = ConvertShortToArray(lastIFrameInterval)
                    Array.Copy(temp, 0, recBytes, index, temp.Length)
                    index += temp.Length
                    temp = ConvertShortToArray(lastFrameInterval)
                    Array.Copy(temp, 0, recBytes, index, temp.Length)
                    index += temp.Length
                End If
                ReDim Preserve recBytes(recBytes.Length + 2 - 1 + dataBody.Length)
                ' The length field is taken from dataBody.Length, so it always matches the body
                ' written after it.
                temp = ConvertShortToArray(dataBody.Length)
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                Array.Copy(dataBody, 0, recBytes, index, dataBody.Length)
                index += dataBody.Length
                Return recBytes
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRTP_ToBytes")
            End Try
            ' Nothing means serialization failed.
            Return Nothing
        End Function

        ''' <summary>
        ''' This reads dataLen and has no catch, so a body over 65535 bytes makes ToString throw
        ''' instead of returning text.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Return String.Format("v:{0},p:{1},x:{2},cc:{3},m:{4},pt:{5},packetSeq:{6},simCard:{7},logicalChannelID:{8},dataType:{9},split:{10},date:{11},lastIFrameInterval:{12},lastFrameInterval:{13},dataLen:{14},dataBody:{15}", .vFlag, .pFlag, .xFlag, .ccFlag, .mFlag, .ptFlag, .packetSeq, .simCard, .logicalChannelID, .dataType, .splitFlag, .dateFlag, .lastIFrameInterval, .lastFrameInterval, .dataLen, BitConverter.ToString(.dataBody))
            End With
        End Function
    End Class
End Namespace
