' Helpers for the GB terminal protocol: they decode BCD clock bytes into a Date, pack a message
' header into bytes, build a region code and turn alert bit flags into numbered lists inside alert
' messages. The clock and header builders catch every exception, log it as critical and still
' return something: the current time, or a header that may be only partly written.
Imports System.Text
Imports System.Reflection
Imports WindowsControlLibrary.GBPlatform
Module ModuleGB


    ''' <summary>
    ''' Reads the clock from length bytes starting at startPos: years after 2000, month, day, hour,
    ''' minute and an optional seconds byte, each one BCD byte as GB/T 19056 writes them.
    ''' </summary>
    Public Function CmdGetTrackRecorderClock(ByVal tmp As Byte(), ByVal startPos As Integer, ByVal length As Integer) As Date
        Try
            ' Throws when length is below 5 or startPos plus length runs past tmp; the catch then
            ' returns Now. Bytes past the sixth are ignored.
            Dim vBuf As Byte() = New Byte(length - 1) {}
            Array.Copy(tmp, startPos, vBuf, 0, vBuf.Length)
            Dim vSec As Byte
            If vBuf.Length = 5 Then
                vSec = 0
            Else
                vSec = vBuf(5)
            End If
            ' Invalid BCD, for example a month byte 0x13 decoding to 13, makes the Date
            ' constructor throw, which also ends in Now.
            Return New Date(2000 + Bcd(vBuf(0)), Bcd(vBuf(1)), Bcd(vBuf(2)), Bcd(vBuf(3)), Bcd(vBuf(4)), Bcd(vSec))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderClock")
        End Try
        ' Callers cannot tell this fallback from a real clock reading.
        Return Now
    End Function
    ''' <summary>
    ''' Same decoding with the whole array as the buffer; a Nothing array is also caught and returns
    ''' Now.
    ''' </summary>
    Public Function CmdGetTrackRecorderClock(ByVal data As Byte()) As Date
        Try
            Dim vSec As Byte
            If data.Length = 5 Then
                vSec = 0
            Else
                vSec = data(5)
            End If
            Return New Date(2000 + Bcd(data(0)), Bcd(data(1)), Bcd(data(2)), Bcd(data(3)), Bcd(data(4)), Bcd(vSec))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderClock")
        End Try
        Return Now
    End Function
    Private Function Bcd(ByVal b As Byte) As Integer
        ' The high nibble gives the tens and the low nibble the units, so 0x25 gives 25. Nibbles
        ' above 9 are not rejected: 0x1A gives 20.
        Return (b >> 4) * 10 + (b And &HF)
    End Function
    Public Function BatchMsgHeadCombin(ByVal msgId As EnumGBMsgDefine, ByVal isPacketSplit As EnumGBIsPacketSplit, ByVal isEncrypt As EnumGBIsEncrypt, ByVal simCard As String, ByVal msgSerialNo As UShort, ByVal bodyLen As UShort, ByVal subMsgTotal As UShort, ByVal subMsgSerialNo As UShort) As Array
        Dim headLen As Byte = 0
        If isPacketSplit Then
            headLen = 4
        End If
        ' The 12 bytes are 2 for the message id, 2 for body properties, 6 for the SIM BCD and 2
        ' for the serial. Splitting adds 2 for the packet total and 2 for the sub serial.
        Dim head As Byte() = New Byte(12 + headLen - 1) {}
        Try
            Dim pos As Integer = 0
            head(pos) = CByte((msgId >> 8) And 255)
            pos += 1
            head(pos) = CByte(msgId And 255)
            pos += 1
            Dim msgBodyProperty As Short
            ' The split flag goes to bit 13 and the encryption value starts at bit 10, so a body
            ' length of 1024 or more spills into those bits. Split, unencrypted, 100 bytes gives
            ' 8292, sent as 0x20 0x64.
            msgBodyProperty = 8192 * CInt(isPacketSplit)
            msgBodyProperty += 1024 * CInt(isEncrypt)
            ' msgBodyProperty is a Short, so a sum above 32767 (bodyLen 40000, say) throws
            ' OverflowException. Only the two id bytes are then set.
            msgBodyProperty += bodyLen
            head(pos) = CByte((msgBodyProperty >> 8) And 255)
            pos += 1
            head(pos) = CByte(msgBodyProperty And 255)
            pos += 1
            Dim arr() As Byte = ModulePacket.GetBCDArray(simCard)
            ' Because the header size is fixed, the message serial lands at byte 10 only if arr is
            ' exactly six bytes long.
            Array.Copy(arr, 0, head, pos, arr.Length)
            pos += arr.Length
            head(pos) = CByte(msgSerialNo >> 8 And 255)
            pos += 1
            head(pos) = CByte(msgSerialNo And 255)
            pos += 1
            If isPacketSplit Then
                head(pos) = CByte(subMsgTotal >> 8 And 255)
                pos += 1
                head(pos) = CByte(subMsgTotal And 255)
                pos += 1
                head(pos) = CByte(subMsgSerialNo >> 8 And 255)
                pos += 1
                head(pos) = CByte(subMsgSerialNo And 255)
                pos += 1
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchMsgHeadCombin")
        End Try
        ' Returned even after a caught exception, with the unwritten bytes left zero.
        Return head
    End Function
    Public Function GetRegionCode(ByVal tr As ClassGBTerminalRegister) As String

        ' SYID 44 and XYID 100 give 440100. The Double arithmetic is what gets formatted.
        Return (tr.SYID * 10000.0 + tr.XYID).ToString()
    End Function
    ''' <summary>
    ''' Channels are listed from 1, bit 0 being channel 1; a flag of 5 lists "1 3 ". A zero flag
    ''' leaves the number empty in the message.
    ''' </summary>
    Public Function GetVideoSignalLostAlert(ByVal flag As UInt32) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To 31
            ' Shift bit i down and mask it. Channel numbers are i + 1, so bit 0 is channel 1.
            Dim bit As Byte = ((flag >> i) And &H1UL)
            If bit = 1 Then
                sb.AppendFormat("{0} ", i + 1)
            End If
        Next
        Return String.Format("第{0}通道产生视频信号丢失报警", sb.ToString())
    End Function
    ''' <summary>
    ''' Same channel listing as the loss alert, used for the video masking alert message.
    ''' </summary>
    Public Function GetVideoSignalMaskAlert(ByVal flag As UInt32) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To 31
            Dim bit As Byte = ((flag >> i) And &H1UL)
            If bit = 1 Then
                sb.AppendFormat("{0} ", i + 1)
            End If
        Next
        Return String.Format("第{0}通道产生视频信号遮挡报警", sb.ToString())
    End Function
    ''' <summary>
    ''' Only 16 bits are scanned, and memory units are numbered from 1, so a flag of 3 lists "1 2 ".
    ''' </summary>
    Public Function GetVideoMemoryFaultAlert(ByVal flag As UInt16) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To 15
            Dim bit As Byte = ((flag >> (i And &HFUS)) And &H1US)
            If bit = 1 Then
                sb.AppendFormat("{0} ", i + 1)
            End If
        Next
        Return String.Format("第{0}号存储器故障报警", sb.ToString())
    End Function
End Module
