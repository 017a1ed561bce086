' Holds the platform's reply to a terminal registration: the serial number being answered, a
' result code and, on success, a password string. FromBytes reads fields in the same order ToBytes
' writes them: serial, then result, then password.
Imports ClassLibraryGB.GBPlatform

Namespace GBPlatform
Public Class ClassGBTerminalRegisterAck
    Public Property SerialNo As UInt16
    Public Property Result As EnumTerminalRegisterACKResult
    Public Property Pwd As String

    Public Function FromBytes(ByVal mc As ClassGBMsgContent) As Boolean
        Dim offset As Integer = 0
        Try
            With Me
                .SerialNo = GetWordFromByte(mc.Msgbody, offset)
                offset += 2

                .Result = mc.Msgbody(offset)
                offset += 1

                ' The password is every byte after the 2-byte serial and the 1-byte result.
                .Pwd = GetStringFromByteArray(mc.Msgbody, mc.Msgbody.Length - offset, offset)

            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNormalAck")
        End Try

        Return Nothing
    End Function


    Public Function ToBytes() As Byte()
        Try
            Dim l As Integer = 0
            With Me
                ' Only a 成功 result carries the password; any other result encodes as exactly three
                ' bytes.
                If .Result = EnumTerminalRegisterACKResult.成功 Then
                    Dim tmp() As Byte = ConvertStringToArray(.Pwd)
                    ' VB array bounds are upper indexes, so this makes 3 + password length bytes:
                    ' a 6-byte password gives 9.
                    Dim buffer(2 + tmp.Length) As Byte

                    ' The serial is written high byte first.
                    buffer(l) = (.SerialNo >> 8) And &HFF
                    l += 1
                    buffer(l) = .SerialNo And &HFF
                    l += 1

                    buffer(l) = .Result
                    l += 1

                    Array.Copy(tmp, 0, buffer, l, tmp.Length)

                    Return buffer

                Else
                    Dim buffer(2) As Byte

                    buffer(l) = (.SerialNo >> 8) And &HFF
                    l += 1
                    buffer(l) = .SerialNo And &HFF
                    l += 1

                    buffer(l) = .Result

                    Return buffer
                End If
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNormalAck")
        End Try

        Return Nothing
    End Function
End Class
End Namespace
