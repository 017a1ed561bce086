''' <summary>
''' Sends one protocol message to a logged-in terminal. It looks the terminal up by tid through the
''' inherited lookup and quietly skips it when there is no entry or no TCP link. Otherwise it hands
''' the body, the CRC list and an acknowledgement-required flag to a batch sender.
''' </summary>
Public Class ClassTerminalManager
    Inherits ClassTerminalLoginInfoManager

    Public Sub SendMsgToTerminal(ByVal msgId As GBPlatform.EnumGBMsgDefine, ByVal tid As String, ByVal body() As Byte, ByVal crcList As GBPlatform.ClassCrcSendByte)
        Try
            Dim ti As ClassTerminalLoginInfo = IsContainsTerminal(tid)
            If ti Is Nothing OrElse ti.ITcp Is Nothing Then Exit Sub
            Dim smt As New GBPlatform.ClassSendMsgToTerminal
            smt.BatchSendMsg(msgId, tid, body, ti.ITcp, crcList, GBPlatform.EnumGBIsNeedAck.需要确认)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendMsgToTerminal")
        End Try
    End Sub
End Class
