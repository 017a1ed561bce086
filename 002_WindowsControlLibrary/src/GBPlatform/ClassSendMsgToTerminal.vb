Namespace GBPlatform
    ''' <summary>
    ''' Builds one framed message for a terminal and sends it. The method builds a header for a
    ''' single unencrypted, unsplit packet, appends the body and an XOR check byte, and escapes the
    ''' result between 0x7E delimiters. Frames that need an acknowledgement go to crcList; all
    ''' others are sent directly on itcp.
    ''' </summary>
    Public Class ClassSendMsgToTerminal
        Public Sub BatchSendMsg(ByVal msgId As EnumGBMsgDefine, ByVal simCard As String, ByVal msgBody() As Byte, ByVal itcp As TITCP, ByVal crcList As ClassCrcSendByte, ByVal isNeedAck As EnumGBIsNeedAck)
            Try
                ' With no connection the call does nothing and logs nothing.
                If itcp Is Nothing Then Exit Sub
                ' The serial number is taken from crcList first because the header embeds it.
                Dim serialNo As UShort = crcList.GetSerialNo(msgBody, itcp)
                Dim head() As Byte = BatchMsgHeadCombin(msgId, EnumGBIsPacketSplit.短消息不需分包, EnumGBIsEncrypt.无加密, simCard, serialNo, msgBody.Length, 0, 0)
                Dim basePacket As New List(Of Byte)(head)
                basePacket.AddRange(msgBody)
                ' The check byte covers header and body before escaping, so it is escaped too if
                ' it equals 0x7E or 0x7D.
                basePacket.Add(GetXorCrcBasic(basePacket.ToArray))
                Dim frame As New List(Of Byte)
                frame.Add(&H7E)
                For Each b As Byte In basePacket
                    ' Example: body bytes 0x7E 0x41 go out as 0x7D 0x02 0x41, and 0x7D goes out as
                    ' 0x7D 0x01, so 0x7E marks only the frame edges.
                    If b = &H7E Then
                        frame.Add(&H7D)
                        frame.Add(2)
                    ElseIf b = &H7D Then
                        frame.Add(&H7D)
                        frame.Add(1)
                    Else
                        frame.Add(b)
                    End If
                Next
                frame.Add(&H7E)
                ' Frames needing an ack are passed to crcList with msgId and serialNo and are not
                ' sent here.
                If isNeedAck = EnumGBIsNeedAck.需要确认 Then
                    crcList.Add(frame.ToArray, itcp, msgId, serialNo)
                Else
                    itcp.Send(frame.ToArray)
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchSendMsg")
            End Try
        End Sub
    End Class
End Namespace
