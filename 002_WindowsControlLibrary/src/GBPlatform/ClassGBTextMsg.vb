' Converts a text message to and from a body made of one flag byte followed by the text bytes. A
' ClassGBTextMsgFlag object holds the flag and turns it to and from that byte.
Imports ClassLibraryGB.GBPlatform

Namespace GBPlatform
Public Class ClassGBTextMsg
    Public Function ToBytes() As Byte()
        Try
            Dim tmp() As Byte = ConvertStringToArray(Me.TxtMsg)
            ' The text is cut to 1024 bytes, so the body never exceeds 1025 bytes.
            If tmp.Length > 1024 Then Array.Resize(tmp, 1024)

            ' An upper bound of tmp.Length leaves one extra slot, at index 0, for the flag.
            Dim result(tmp.Length) As Byte
            result(0) = Me.TxtMsgFlag.ToByte

            Array.Copy(tmp, 0, result, 1, tmp.Length)

            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTextMsg_ToBytes")
        End Try

        Return Nothing
    End Function

    Public Function FromBytes(ByVal body() As Byte) As Boolean
        Try
            Dim tmpFlag As Byte = body(0)
            ' An upper bound of Length - 2 holds Length - 1 bytes, which is everything after the
            ' flag. An empty body throws at body(0) and returns False, while a 1-byte body gives
            ' an empty text.
            Dim tmp(body.Length - 2) As Byte
            Array.Copy(body, 1, tmp, 0, tmp.Length)

            Me.TxtMsg = GetStringFromByteArray(tmp)
            Me.TxtMsgFlag.FromByte(tmpFlag)

            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTextMsg")
        End Try

        Return Nothing
    End Function


    Public Property TxtMsg As String
    ''' <summary>
    ''' Created with New so that FromBytes can call FromByte on the existing instance.
    ''' </summary>
    Public Property TxtMsgFlag As New ClassGBTextMsgFlag
End Class
End Namespace
