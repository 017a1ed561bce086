' Holds the settings of a real-time audio/video transfer request and packs them into a
' variable-length byte message. The message is a length-prefixed server address, then two 16-bit
' ports, then three one-byte codes. The playback request inherits this output and appends its own
' fields.
Namespace GBPlatform
Public Class ClassGBAVRealTransReq
    Public Property codeStreamType As EnumGBVideoCodeStreamType
    Public Property dataType As EnumGBVideoTransDataType
    Public Property logicalChannelID As EnumGBAVLogicalChannelID
    Public Property udpPort As UInt16
    Public Property tcpPort As UInt16
    Public Property serverIp As String = ""

    Public Overridable Function ToBytes() As Byte()
        Dim sameStr As Byte() = System.Text.Encoding.Default.GetBytes(serverIp)
        Dim bytes(0 To 1 + sameStr.Length + 2 + 2 + 3 - 1) As Byte
        Dim index As Int32 = 0
        bytes(index) = CByte(sameStr.Length)
        index += 1
        Array.Copy(sameStr, 0, bytes, index, sameStr.Length)
        index += sameStr.Length

        Dim tmpBytes() As Byte = ConvertShortToArray(tcpPort)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        tmpBytes = ConvertShortToArray(udpPort)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        bytes(index) = logicalChannelID
        index += 1
        bytes(index) = dataType
        index += 1
        bytes(index) = codeStreamType
        Return bytes
    End Function
End Class
End Namespace
