' Decodes compound RTCP packets received as byte arrays and prints their contents. A manager's
' BatchRec parses one common header with ClassRtcpCommonHeader.FromBytes, raises RecEntirePacket
' with that header, then recurses on the leftover bytes, so packets are handled in the order they
' appear. Each manager handles its own event and reads the payload by packet type at a running
' index. Report blocks are read by ClassRtcpSSRCReportBlock.FromBytes and SDES chunks by
' ClassRtcpSdesItem.ReadChunks; both advance the caller's index by reference. Exceptions are
' caught and written to the application log rather than thrown.
Imports System.Runtime.InteropServices

Namespace RTCP
''' <summary>
''' Holds one RTCP packet's common header fields and a copy of the payload that follows the 4-byte
''' header.
''' </summary>
Public Class ClassRtcpCommonHeader

	Public Sub New()
		With Me
			' Starts with an empty payload so ToString has an array to format even before
			' FromBytes has run.
			.recData = New Byte() {}
		End With
	End Sub

	Public Property recData As Byte()

	''' <summary>
	''' Payload length in bytes, already scaled from the header's word count; the 4 header bytes are
	''' not included.
	''' </summary>
	Public Property dataLen() As Integer

	Public Property pt() As IANA_RTCP_TYPE

	''' <summary>
	''' Low five bits of the first header byte, 0 to 31; the managers use it as the number of report
	''' blocks or SDES chunks to read.
	''' </summary>
	Public Property rc() As Byte

	Public Property pFlag() As Byte

	Public Property vFlag() As Byte

	''' <summary>
	''' Parses the header from the start of recBytes and copies dataLen payload bytes into recData.
	''' srcIndex grows by the 4 header bytes plus the payload, so afterwards it marks where the next
	''' packet begins. Returns False when fewer than 4 bytes are given or when a step throws, for
	''' example when the length field claims more bytes than remain.
	''' </summary>
	Public Function FromBytes(recBytes As Byte(), ByRef srcIndex As Integer) As Boolean
		Try
			Dim i As Integer = 0
			If recBytes.Length < 4 Then
				Return False
			End If
			' Example: a first byte of &H81 gives vFlag 2, pFlag 0 and rc 1.
			Dim tmp As Byte = recBytes(i)
			Me.vFlag = (tmp >> 6) And &H3
			Me.pFlag = (tmp >> 5) And &H1
			Me.rc = CByte((tmp >> 0) And &H1F)
			i += 1

			' The byte is cast without a range check, so values outside the enum pass through and
			' reach the managers' Case Else.
			Me.pt = CType(recBytes(i), IANA_RTCP_TYPE)
			i += 1
			' The length field counts 32-bit words after the header, so it is multiplied by 4; a
			' field of 2 gives dataLen 8.
			Me.dataLen = ModulePacket.GetWordFromByte(recBytes, i) * 4
			i += 2

			' Array.Copy throws when the buffer is shorter than 4 + dataLen; the Catch turns that
			' into a False result.
			Array.Resize(Me.recData, Me.dataLen)
			Array.Copy(recBytes, i, recData, 0, recData.Length)
			i += dataLen
			srcIndex += i

			Return True
		Catch ex As Exception
			My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpBasic_FromBytes")

		End Try
		Return False
	End Function

	''' <summary>
	''' Shows the header fields with the payload as dash-separated hex pairs from
	''' BitConverter.ToString; the managers log this text for packet types they do not decode.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim re As String
		re = String.Format("v:{0},pt:{1},rc:{2},pt:{3},dataLen:{4},data:{5},", Me.vFlag, _
		   [Enum].GetName(GetType(IANA_RTCP_TYPE), Me.pt),
			Me.rc,
		   Me.pt,
		   Me.dataLen,
		   BitConverter.ToString(Me.recData))
		Return re
	End Function
End Class


''' <summary>
''' One SDES item: its type, its declared length and its content decoded as UTF-8.
''' </summary>
Public Class ClassRtcpSdesItem
	Public Property itemType As IANA_RTCP_SDES
	Public Property itemLen As Integer
	Public Property content As String = ""

	''' <summary>
	''' Reads count SDES chunks from index on: each an SSRC (kept in ssrc), then items up to an END
	''' byte, padded to 32 bits; an item is a type byte, a length byte, then up to 255 content bytes.
	''' </summary>
	Public Shared Function ReadChunks(data As Byte(), ByRef index As Integer, count As Integer, ByRef ssrc As Integer) As List(Of ClassRtcpSdesItem)
		Dim itemList As New List(Of ClassRtcpSdesItem)
		' Each chunk overwrites ssrc, so the caller ends up with the SSRC of the last chunk only,
		' while items from all chunks go into one list.
		For i1 As Integer = 0 To count - 1
			ssrc = ModulePacket.GetInt32FromByteArray(data, index)
			index += 4
			' The loop ends at a zero type byte; if a chunk has no END byte before the payload
			' ends, data(index) throws.
			Do While data(index) <> IANA_RTCP_SDES.RTCP_SDES_END
				Dim sdesItem As New ClassRtcpSdesItem
				With sdesItem
					.itemType = CType(data(index), IANA_RTCP_SDES)
					index += 1
					.itemLen = data(index)
					index += 1
					.content = System.Text.Encoding.UTF8.GetString(data, index, .itemLen)
					index += .itemLen
				End With
				itemList.Add(sdesItem)
			Loop
			' Skips the END byte and the padding up to the next multiple of 4: an END at index 10
			' or 11 gives 12, and an END at 12 gives 16. Offsets count from the payload start,
			' which follows the 4-byte header and so sits on a 32-bit boundary.
			index = (index \ 4 + 1) * 4
		Next
		Return itemList
	End Function

	Public Overrides Function ToString() As String
		Dim tmp = Me
		Dim re = String.Format("itemType:{0},itemLen:{1},content:{2}", tmp.itemType, tmp.itemLen, tmp.content)
		Return re
	End Function
End Class


''' <summary>
''' One 24-byte report block as carried in sender and receiver reports.
''' </summary>
Public Class ClassRtcpSSRCReportBlock
	Public Property dlsr As Integer
	Public Property lsr As Integer
	Public Property interarrivalJitter As Integer
	Public Property extHighestSeqNumRcv As Integer
	Public Property cumulativeLostNum As Integer
	Public Property fractionLost As Byte
	Public Property ssrcResource As Integer
	''' <summary>
	''' Reads from srcIndex onward and, on success, sets srcIndex 24 bytes further so the caller can
	''' read the next block. If an exception occurs, srcIndex is left unchanged and False is
	''' returned.
	''' </summary>
	Public Function FromBytes(recBytes As Byte(), ByRef srcIndex As Integer) As Boolean

		Try
			Dim i As Integer = srcIndex

			Me.ssrcResource = ModulePacket.GetInt32FromByteArray(recBytes, i)
			i += 4
			Me.fractionLost = recBytes(i)
			i += 1
			' The cumulative lost count is a 3-byte field assembled high byte first: bytes 00 01
			' 02 give ((0 << 8) + 1) << 8 + 2 = 258.
			Dim tmpInt32 As Integer = CInt(recBytes(i)) << 8
			i += 1
			tmpInt32 += CInt(recBytes(i))
			tmpInt32 <<= 8
			i += 1
			tmpInt32 += CInt(recBytes(i))
			i += 1
			Me.cumulativeLostNum = tmpInt32
			Me.extHighestSeqNumRcv = ModulePacket.GetInt32FromByteArray(recBytes, i)
			i += 4
			Me.interarrivalJitter = ModulePacket.GetInt32FromByteArray(recBytes, i)
			i += 4
			Me.lsr = ModulePacket.GetInt32FromByteArray(recBytes, i)
			i += 4
			Me.dlsr = ModulePacket.GetInt32FromByteArray(recBytes, i)
			i += 4
			srcIndex = i
			Return True
		Catch ex As Exception
			My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpSSRCReportBlock_FromBytes")
		End Try
		Return False
	End Function

	Public Overrides Function ToString() As String
		Dim tmp As ClassRtcpSSRCReportBlock = Me
		Dim re As String = String.Format("ssrcResource:{0},fractionLost:{1},cumulativeLostNum:{2},extHighestSeqNumRcv:{3},interarrivalJitter:{4},lsr:{5},dlsr:{6}", _
					tmp.ssrcResource, _
					tmp.fractionLost, _
					tmp.cumulativeLostNum, _
					tmp.extHighestSeqNumRcv, _
					tmp.interarrivalJitter, _
					tmp.lsr, _
					tmp.dlsr)
		Return re
	End Function
End Class


''' <summary>
''' Splits a buffer of stacked RTCP packets and prints each packet's decoded fields to the console.
''' </summary>
Public Class ClassRtcpManager

	''' <summary>
	''' Parses the first packet, raises RecEntirePacket for it, then copies the remaining bytes into
	''' a new array and calls itself on that. Here i is both the consumed length and the offset of
	''' the rest. Recursion ends when no bytes remain or when a header fails to parse; any bytes
	''' after a failed header are dropped.
	''' </summary>
	Public Sub BatchRec(recBytes As Byte())
		Try
			Dim re As Boolean
			Dim i As Integer
			Dim rtcpBasic As New ClassRtcpCommonHeader
			i = 0
			re = rtcpBasic.FromBytes(recBytes, i)
			If re Then
				RaiseEvent RecEntirePacket(Me, recBytes, rtcpBasic)
				If i < recBytes.Length Then
					Dim t(recBytes.Length - i - 1) As Byte
					Array.Copy(recBytes, i, t, 0, t.Length)
					BatchRec(t)
				End If
			Else
				Exit Sub
			End If
		Catch ex As Exception
			My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpManager_BatchRec")
		End Try

	End Sub

    ''' <summary>
    ''' Raised once per parsed packet with the buffer passed to that BatchRec call and the parsed
    ''' header; outside subscribers receive it alongside the class's own handler.
    ''' </summary>
    Public Event RecEntirePacket(sender As Object, recBytes As Byte(), rtcpBasic As ClassRtcpCommonHeader)
    ''' <summary>
    ''' Decodes rtcpBasic.recData by packet type, reading fields in wire order at dataIndex; any
    ''' exception is logged and the packet is otherwise ignored.
    ''' </summary>
    Private Sub ClassRtcpManager_RecEntirePacket(sender As Object, recBytes As Byte(), rtcpBasic As ClassRtcpCommonHeader) Handles Me.RecEntirePacket
        Try
            Dim recDataByte() As Byte = rtcpBasic.recData
            Dim dataIndex As Integer = 0

            Select Case rtcpBasic.pt
                Case IANA_RTCP_TYPE.RTCP_APP
                    Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4
                    ' The APP name is four bytes; everything after it is read as UTF-8 content.
                    Dim tmpName As String = System.Text.Encoding.UTF8.GetString(recDataByte, dataIndex, 4)
                    dataIndex += 4
                    Dim content As String = System.Text.Encoding.UTF8.GetString(recDataByte, dataIndex, recDataByte.Length - dataIndex)
                    Console.WriteLine(String.Format("rec APP ,ssrc:{0}, appName:{1},appContent:{2}", ssrc, tmpName, content))
                Case IANA_RTCP_TYPE.RTCP_BYE
                    Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4
                    Console.WriteLine(String.Format("rec BYE ,ssrc:{0}, rtcpBasic.rc:{1}", ssrc, rtcpBasic.rc))
                Case IANA_RTCP_TYPE.RTCP_RR
                    Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4
                    Dim reportList As New List(Of ClassRtcpSSRCReportBlock)
                    ' rc report blocks follow the reporter's SSRC; a block that fails to parse is
                    ' left out of the list.
                    For i1 As Integer = 0 To rtcpBasic.rc - 1
                        Dim tmpReport As New ClassRtcpSSRCReportBlock
                        Dim re As Boolean = tmpReport.FromBytes(recDataByte, dataIndex)
                        If re Then
                            reportList.Add(tmpReport)
                        End If
                    Next
                    Dim sb As New System.Text.StringBuilder()
                    For Each nn In reportList
                        sb.Append(nn.ToString + ",")
                    Next

                    Console.WriteLine(String.Format("rec RR ,ssrc:{0}, rtcpBasic.rc:{1},reportList:{2}", ssrc, rtcpBasic.rc, sb.ToString()))
                Case IANA_RTCP_TYPE.RTCP_SDES
                    Dim ssrc As Integer
                    ' ReadChunks hands back the SSRC of the last chunk through ssrc.
                    Dim itemList As List(Of ClassRtcpSdesItem) = ClassRtcpSdesItem.ReadChunks(recDataByte, dataIndex, rtcpBasic.rc, ssrc)
                    Dim sb As New System.Text.StringBuilder()
                    For Each nn In itemList
                        sb.AppendFormat(nn.ToString)
                    Next
                    Console.WriteLine(String.Format("rec SDES ,ssrc:{0}, rtcpBasic.rc:{1},reportList:{2}", ssrc, rtcpBasic.rc, sb.ToString()))
                Case IANA_RTCP_TYPE.RTCP_SR
                    Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4
                    ' Two 32-bit reads form the 64-bit NTP timestamp, high word first: &H00000001
                    ' and &H80000000 give &H0000000180000000.
                    Dim ntpTimeStamp As ULong = (CULng(ModulePacket.GetDWordFromByte(recDataByte, dataIndex)) << 32) Or ModulePacket.GetDWordFromByte(recDataByte, dataIndex + 4)
                    dataIndex += 8
                    Dim rtcTimeStamp As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4

                    Dim senderPacketCount As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4
                    Dim senderOctectPacketCount As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
                    dataIndex += 4

                    Dim reportList As New List(Of ClassRtcpSSRCReportBlock)
                    ' Report blocks start after 24 bytes: SSRC, the 8-byte NTP timestamp, the
                    ' timestamp and the two counts.
                    For i1 As Integer = 0 To rtcpBasic.rc - 1
                        Dim tmpReport As New ClassRtcpSSRCReportBlock
                        Dim re As Boolean = tmpReport.FromBytes(recDataByte, dataIndex)
                        If re Then
                            reportList.Add(tmpReport)
                        End If
                    Next
                    Dim sb As New System.Text.StringBuilder()
                    For Each nn In reportList
                        sb.Append(nn.ToString + ",")
                    Next

                    Console.WriteLine(String.Format("rec SR ,ssrc:{0}, ntpTimeStamp:{1},rtcTimeStamp:{2}, senderPacketCount:{3}, senderOctectPacketCount:{4}, rtcpBasic.rc:{5},reportList:{6}", ssrc, ntpTimeStamp, rtcTimeStamp, senderPacketCount, senderOctectPacketCount, rtcpBasic.rc, sb.ToString()))
                Case Else
                    ' Types without a case, such as FIR, NACK and VOIPMETRICS, are written to the
                    ' application log with the header's ToString text.
                    My.Application.Log.WriteEntry("收到未解析的RTCP数据：" & rtcpBasic.ToString)

            End Select
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpManager_RecEntirePacket")
        End Try

	End Sub

	Public Function GetSr() As Byte()
		Return Nothing
	End Function
End Class


''' <summary>
''' Follows the same parse-and-dispatch flow as ClassRtcpManager, with its own RecEntirePacket event
''' and handler.
''' </summary>
Public Class ClassRtcpGBManager

	''' <summary>
	''' Recursively splits stacked packets, stopping at the end of the buffer or at the first header
	''' that fails to parse.
	''' </summary>
	Public Sub BatchRec(recBytes As Byte())
		Try
			Dim re As Boolean
			Dim i As Integer
			Dim rtcpBasic As New ClassRtcpCommonHeader
			i = 0
			re = rtcpBasic.FromBytes(recBytes, i)
			If re Then
				RaiseEvent RecEntirePacket(Me, recBytes, rtcpBasic)
				If i < recBytes.Length Then
					Dim t(recBytes.Length - i - 1) As Byte
					Array.Copy(recBytes, i, t, 0, t.Length)
					BatchRec(t)
				End If
			Else
				Exit Sub
			End If
		Catch ex As Exception
			My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpManager_BatchRec")
		End Try

	End Sub

    Public Event RecEntirePacket(sender As Object, recBytes() As Byte, rtcpBasic As ClassRtcpCommonHeader)
    ''' <summary>
    ''' Dispatches on packet type and prints the decoded fields; exceptions are logged under the
    ''' same source name that ClassRtcpManager uses.
    ''' </summary>
    Private Sub ClassRtcpManager_RecEntirePacket(sender As Object, recBytes() As Byte, rtcpBasic As ClassRtcpCommonHeader) Handles Me.RecEntirePacket

		Try
			Dim recDataByte() As Byte = rtcpBasic.recData
			Dim dataIndex As Integer = 0

			Select Case rtcpBasic.pt
				Case IANA_RTCP_TYPE.RTCP_APP
					Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4
					Dim tmpName As String = System.Text.Encoding.UTF8.GetString(recDataByte, dataIndex, 4)
					dataIndex += 4
					Dim content As String = System.Text.Encoding.UTF8.GetString(recDataByte, dataIndex, recDataByte.Length - dataIndex)
					Console.WriteLine(String.Format("rec APP ,ssrc:{0}, appName:{1},appContent:{2}", ssrc, tmpName, content))
				Case IANA_RTCP_TYPE.RTCP_BYE
					Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4
					Console.WriteLine(String.Format("rec BYE ,ssrc:{0}, rtcpBasic.rc:{1}", ssrc, rtcpBasic.rc))
				Case IANA_RTCP_TYPE.RTCP_RR
					Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4
					Dim reportList As New List(Of ClassRtcpSSRCReportBlock)
					For i1 As Integer = 0 To rtcpBasic.rc - 1
						Dim tmpReport As New ClassRtcpSSRCReportBlock
						Dim re As Boolean = tmpReport.FromBytes(recDataByte, dataIndex)
						If re Then
							reportList.Add(tmpReport)
						End If
					Next
					Dim sb As New System.Text.StringBuilder()
					For Each nn In reportList
						sb.Append(nn.ToString + ",")
					Next

					Console.WriteLine(String.Format("rec RR ,ssrc:{0}, rtcpBasic.rc:{1},reportList:{2}", ssrc, rtcpBasic.rc, sb.ToString()))
				Case IANA_RTCP_TYPE.RTCP_SDES
					Dim ssrc As Integer
					Dim itemList As List(Of ClassRtcpSdesItem) = ClassRtcpSdesItem.ReadChunks(recDataByte, dataIndex, rtcpBasic.rc, ssrc)
					Dim sb As New System.Text.StringBuilder()
					For Each nn In itemList
						sb.AppendFormat(nn.ToString)
					Next
					Console.WriteLine(String.Format("rec SDES ,ssrc:{0}, rtcpBasic.rc:{1},reportList:{2}", ssrc, rtcpBasic.rc, sb.ToString()))
				Case IANA_RTCP_TYPE.RTCP_SR
					Dim ssrc As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4
					' The high 32 bits come first and the low 32 bits second, OR-ed into one
					' 64-bit NTP timestamp.
					Dim ntpTimeStamp As ULong = (CULng(ModulePacket.GetDWordFromByte(recDataByte, dataIndex)) << 32) Or ModulePacket.GetDWordFromByte(recDataByte, dataIndex + 4)
					dataIndex += 8
					Dim rtcTimeStamp As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4

					Dim senderPacketCount As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4
					Dim senderOctectPacketCount As Integer = ModulePacket.GetInt32FromByteArray(recDataByte, dataIndex)
					dataIndex += 4

					Dim reportList As New List(Of ClassRtcpSSRCReportBlock)
					' Report blocks follow the 24 bytes of sender info; blocks that fail to parse
					' are not added to the list.
					For i1 As Integer = 0 To rtcpBasic.rc - 1
						Dim tmpReport As New ClassRtcpSSRCReportBlock
						Dim re As Boolean = tmpReport.FromBytes(recDataByte, dataIndex)
						If re Then
							reportList.Add(tmpReport)
						End If
					Next
					Dim sb As New System.Text.StringBuilder()
					For Each nn In reportList
						sb.Append(nn.ToString + ",")
					Next

					Console.WriteLine(String.Format("rec SR ,ssrc:{0}, ntpTimeStamp:{1},rtcTimeStamp:{2}, senderPacketCount:{3}, senderOctectPacketCount:{4}, rtcpBasic.rc:{5},reportList:{6}", ssrc, ntpTimeStamp, rtcTimeStamp, senderPacketCount, senderOctectPacketCount, rtcpBasic.rc, sb.ToString()))
				Case Else
					' Packet types without a case are logged with the header's ToString text.
					My.Application.Log.WriteEntry("收到未解析的RTCP数据：" & rtcpBasic.ToString)

			End Select
		Catch ex As Exception
			My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRtcpManager_RecEntirePacket")
		End Try

	End Sub

End Class
End Namespace
