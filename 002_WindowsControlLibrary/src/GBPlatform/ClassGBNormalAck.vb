' Parses a terminal's general acknowledgement body into the serial number being answered, the
' acknowledged message ID and a one-byte result. FromBytes returns False when the body is shorter
' than five bytes or when an exception is logged.
Namespace GBPlatform

    ''' <summary>
    ''' 终端通用应答
    ''' </summary>
    Public Class ClassGBNormalAck
        Public Property SerialNo As UInt16
        Public Property AckSN As EnumGBMsgDefine
        Public Property Result As EnumACKResult

        Public Function FromBytes(mc As ClassGBMsgContent) As Boolean
            Dim offset As Integer = 0
            If mc.Msgbody.Length < 5 Then Return False

            Try
                With Me
                    .SerialNo = GetWordFromByte(mc.Msgbody, offset)
                    offset += 2

                    .AckSN = GetWordFromByte(mc.Msgbody, offset)
                    offset += 2

                    ' The result is the fifth byte, at offset 4, after the two 2-byte words.
                    .Result = mc.Msgbody(offset)
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNormalAck")
            End Try
            Return False
        End Function
    End Class
End Namespace
