''' <summary>
''' Builds and sends framed acknowledgement packets. GetAckCmd wraps the payload in a frame, and
''' SendAckCmd sends that frame over a TITCP and can log its bytes in hex. Inside SendAckCmd, errors
''' are logged rather than thrown, including the one a Nothing payload causes.
''' </summary>
Public Module ModuleFunction
    Public Sub SendAckCmd(ByVal cmd As Voice.EnumVoiceCmd, ByVal result As Voice.EnumVoiceCmdResult, ByVal data As Byte(), ByVal itcp As TITCP, ByVal writeFile As Boolean, ByVal tid As String)
        Try
            Dim sendData As Byte() = GetAckCmd(cmd, result, data)
            If itcp IsNot Nothing AndAlso sendData IsNot Nothing Then
                itcp.Send(sendData)
            End If
            If writeFile Then
                My.Application.Log.WriteEntry(String.Format("SendAckCmd,tid:{0},cmd:{1},result:{2},data:{3}", tid, cmd, result, BitConverter.ToString(sendData)))
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ModuleFunction_SendAckCmd")
        End Try
    End Sub

    Public Function GetAckCmd(ByVal cmd As Voice.EnumVoiceCmd, ByVal result As Voice.EnumVoiceCmdResult, ByVal data As Byte()) As Byte()
        ' The frame is 0x7E, cmd, result, length high byte, length low byte, payload, 0x7F. A
        ' payload of {1, 2, 3} gives 9 bytes with length bytes 00 03, and only the low 16 bits of
        ' the length are kept.
        Dim sendData(6 + data.Length - 1) As Byte
        sendData(0) = &H7E
        sendData(1) = cmd
        sendData(2) = result
        sendData(3) = (data.Length >> 8) And &HFF
        sendData(4) = data.Length And &HFF
        Array.Copy(data, 0, sendData, 5, data.Length)
        sendData(5 + data.Length) = &H7F
        Return sendData
    End Function
End Module
