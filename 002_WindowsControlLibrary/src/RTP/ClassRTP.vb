' Models one RTP packet as header fields plus a payload and converts between that model and raw
' bytes. FromBytes unpacks a received buffer in wire order: flag byte, marker/payload-type byte,
' sequence number, timestamp, SSRC, ccFlag CSRC words, then everything left as payload. ToBytes
' writes the same order, enlarging its output array as each section becomes known, and ToString
' renders the fields for logging. Both conversions catch every exception, log it as critical, and
' signal failure with False or Nothing instead of throwing.
Imports System.Text
Namespace RTP
    Public Class ClassRTP
        Private dataBodyValue() As Byte
        Private csrcListValue() As Int32
        Private ssrcValue As Int32
        Private timeStampValue As Int32
        Private packetSeqValue As UInt16
        Private ptFlagValue As Byte
        Private mFlagValue As Byte

        ''' <summary>
        ''' With these defaults (version 2, no padding, no extension, CSRC count 1), a fresh packet
        ''' serializes with a first byte of 0x81.
        ''' </summary>
        Private ccFlagValue As Byte = 1

        Private xFlagValue As Byte = 0

        Private pFlagValue As Byte = 0

        Private vFlagValue As Byte = 2

        ''' <summary>
        ''' Starts with empty arrays rather than Nothing, so ToBytes and ToString can read Length
        ''' and enumerate without null checks.
        ''' </summary>
        Public Sub New()
            With Me
                .dataBody = {}
                .csrcList = {}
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



        Public Property csrcList() As Int32()
            Get
                Return csrcListValue
            End Get
            Set(ByVal value() As Int32)
                csrcListValue = value
            End Set
        End Property

        Public Property ssrc() As Int32
            Get
                Return ssrcValue
            End Get
            Set(ByVal value As Int32)
                ssrcValue = value
            End Set
        End Property

        Public Property timeStamp() As Int32
            Get
                Return timeStampValue
            End Get
            Set(ByVal value As Int32)
                timeStampValue = value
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
        ''' Returns True only when header and payload were both parsed. Properties assigned before a
        ''' failure keep their new values, so a False result can leave the object partly updated.
        ''' </summary>
        Public Function FromBytes(ByVal recBytes() As Byte) As Boolean
            Try
                ' This guard only rejects tiny buffers. The fixed header needs 12 bytes plus 4 per
                ' CSRC, and a shorter buffer ends in an exception (at the latest a negative size
                ' in Array.Resize), which the catch turns into False.
                If recBytes.Length < 4 Then
                    Return False
                End If
                Dim index As Integer = 0
                Dim dataByte As Byte = recBytes(index)
                Dim shift As Integer = 0
                ' Byte 0 holds CC in bits 0-3, X in bit 4, P in bit 5 and V in bits 6-7. For
                ' example, 0x80 gives cc=0, x=0, p=0, v=2.
                ccFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&HF)
                shift += 4 '包头标记
                xFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                pFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                vFlag = (dataByte >> (shift And 7)) And Convert.ToByte(&H3)
                shift += 2 '包头标记
                ' shift is reset because the second byte is decoded with fixed bit positions.
                shift = 0
                index += 1
                dataByte = recBytes(index)
                ' Byte 1 holds the marker in bit 7 and the payload type in bits 0-6. For example,
                ' 0xE0 gives m=1 and pt=96.
                mFlag = (dataByte >> (7)) And Convert.ToByte(&H1)
                shift += 1 '扩充位
                ptFlag = (dataByte >> (0)) And Convert.ToByte(&H7F)
                shift += 7 '包头标记
                shift = 0
                index += 1
                packetSeq = GetShortFromByteArray(recBytes, index)
                index += 2
                timeStamp = GetInt32FromByteArray(recBytes, index)
                index += 4
                ssrc = GetInt32FromByteArray(recBytes, index)
                index += 4
                ' With ccFlag 0 this creates an empty array and the loop runs zero times, so the
                ' payload starts right after the SSRC at offset 12.
                csrcList = New Int32(ccFlag - 1) {}
                For i As Integer = 0 To ccFlag - 1
                    csrcList(i) = GetInt32FromByteArray(recBytes, index)
                    index += 4
                Next
                ' Passing the property ByRef goes through VB copy-in/copy-out, so the setter
                ' receives the resized array. Everything after the CSRC list becomes payload; for
                ' example, a 172-byte buffer with cc=0 yields 160 payload bytes.
                Array.Resize(dataBody, recBytes.Length - index)
                Array.Copy(recBytes, index, dataBody, 0, dataBody.Length)
                Return True
            Catch ex As Exception
                ' The log entry includes the whole input buffer as hex.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRTP_FromBytes" & BitConverter.ToString(recBytes))
            End Try
            Return False
        End Function

        Public Function ToBytes() As Byte()
            Try
                ' Eight bytes cover the two flag bytes and the sequence number. The array is
                ' enlarged before each later section is copied in.
                Dim recBytes(7) As Byte
                Dim index As Integer = 0
                Dim dataByte As Byte = 0
                Dim shift As Integer = 0
                ' Each flag is shifted into its bit field and added, so each must fit its width
                ' (cc below 16, x and p 0 or 1, v below 4). Otherwise it spills into a
                ' neighbouring field, or the checked Byte sum exceeds 255 and the catch returns
                ' Nothing.
                dataByte = dataByte + (ccFlag << (shift And 7))
                shift += 4
                dataByte = dataByte + (xFlag << (shift And 7))
                shift += 1
                dataByte = dataByte + (pFlag << (shift And 7))
                shift += 1
                dataByte = dataByte + (vFlag << (shift And 7))
                recBytes(index) = dataByte
                index += 1
                ' For example, m=1 and pt=96 give 0xE0. A ptFlag above 127 spills into the marker
                ' bit or overflows.
                recBytes(index) = (mFlag << 7) + ptFlag
                index += 1
                Dim temp = ConvertShortToArray(packetSeq)
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                ' Grows the array from 8 to 12 bytes so the timestamp (offset 4) and the SSRC
                ' (offset 8) fit.
                ReDim Preserve recBytes(recBytes.Length + 4 - 1)
                temp = ConvertInt32ToArray(timeStamp)
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                temp = ConvertInt32ToArray(ssrc)
                Array.Copy(temp, 0, recBytes, index, temp.Length)
                index += temp.Length
                ' Space is reserved for ccFlag CSRC words, but the loop writes one word per
                ' csrcList entry, so the two must agree. For example, cc=2 with a 10-byte payload
                ' gives 12 + 8 + 10 = 30 bytes; more entries than ccFlag push the copy past the
                ' end and the method returns Nothing.
                ReDim Preserve recBytes(recBytes.Length + ccFlag * 4 - 1 + dataBody.Length)
                For Each curItem As Int32 In csrcList
                    temp = ConvertInt32ToArray(curItem)
                    Array.Copy(temp, 0, recBytes, index, temp.Length)
                    index += temp.Length
                Next
                Array.Copy(dataBody, 0, recBytes, index, dataBody.Length)
                index += dataBody.Length
                Return recBytes
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRTP_ToBytes")
            End Try
            ' Nothing signals a failed build, so callers must check before sending.
            Return Nothing
        End Function

        ''' <summary>
        ''' Lists every header field. CSRC values are joined with a trailing comma, and the payload
        ''' is shown as dash-separated hex.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Dim temp As Integer
                Dim strCsrcList As New StringBuilder()
                For Each temp In csrcList
                    strCsrcList.Append(temp & ",")
                Next
                Return String.Format("RTP PACKET v:{0},p:{1},x:{2},cc:{3},m:{4},pt:{5},packetSeq:{6},timeStamp:{7}, ssrc:{8}, csrcListStr:{9},dataBody:{10}", .vFlag, .pFlag, .xFlag, .ccFlag, .mFlag, .ptFlag, .packetSeq, .timeStamp, .ssrc, strCsrcList, BitConverter.ToString(.dataBody))
            End With

        End Function
    End Class
End Namespace
