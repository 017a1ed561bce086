Public Class ClassTerminalManager
    Inherits ClassTerminalLoginInfoManager

    Public Sub SendMsgToTerminal(ByVal msgId As GBPlatform.EnumGBMsgDefine, ByVal tid As String, ByVal body() As Byte, ByVal crcList As GBPlatform.ClassCrcSendByte)
        Try
            Dim ti As ClassTerminalLoginInfo = IsContainsTerminal(tid)
            If ti Is Nothing OrElse ti.ITcp Is Nothing Then Exit Sub
            Dim serialNo As UShort = crcList.GetSerialNo(body, ti.ITcp)
            Dim head() As Byte = BatchMsgHeadCombin(msgId, GBPlatform.EnumGBIsPacketSplit.短消息不需分包, GBPlatform.EnumGBIsEncrypt.无加密, tid, serialNo, body.Length, 0, 0)
            Dim basePacket As New List(Of Byte)(head)
            basePacket.AddRange(body)
            basePacket.Add(GetXorCrcBasic(basePacket.ToArray))
            Dim frame As New List(Of Byte)
            frame.Add(&H7E)
            For Each b As Byte In basePacket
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
            crcList.Add(frame.ToArray, ti.ITcp, msgId, serialNo)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendMsgToTerminal")
        End Try
    End Sub
End Class
