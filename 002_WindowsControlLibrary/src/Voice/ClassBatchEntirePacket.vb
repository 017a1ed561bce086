Namespace Voice
Public Class ClassBatchEntirePacket
    Private ReadOnly headBytes As Byte()
    Private ReadOnly endBytes As Byte()

    Public Event RecEntirePacket(ByVal sender As Object, ByVal entirePacket As Byte())
    Public Event RecEntirePacketLog(ByVal sender As Object, ByVal entirePakcet As Array, ByVal isWriteLog As Boolean)

    Public Sub New(ByVal head As Byte(), ByVal tail As Byte())
        headBytes = head
        endBytes = tail
    End Sub

    ''' <summary>
    ''' Cuts a buffer into back-to-back framed packets and raises RecEntirePacket once per complete
    ''' packet. Parsing stops at the first frame that is short or malformed, and the bytes from that
    ''' point on are reported through RecEntirePacketLog. Those bytes are not kept for a later call.
    ''' head and tail must each hold at least two bytes, because the first two bytes of each are
    ''' read.
    ''' </summary>
    Public Sub BatchEntirePacket(ByVal recBytes As Byte(), ByVal state As UdpClientStateObject)
        Try
            Dim index As Integer = 0
            While index < recBytes.Length
                ' The header is the head bytes plus six more bytes, and its last byte holds the
                ' tid length. Only the first two head bytes are compared.
                Dim headerLength As Integer = headBytes.Length + 6
                If recBytes.Length - index < headerLength OrElse recBytes(index) <> headBytes(0) OrElse recBytes(index + 1) <> headBytes(1) Then Exit While
                Dim tidLength As Integer = recBytes(index + headerLength - 1)
                Dim lengthIndex As Integer = index + headerLength + tidLength
                If lengthIndex + 2 > recBytes.Length Then Exit While
                ' The content length is the two bytes after the tid, read big-endian.
                Dim contentLength As Integer = recBytes(lengthIndex) * 256 + recBytes(lengthIndex + 1)
                ' Worked example with 2-byte head and tail, starting at index 0. headerLength is
                ' 8, and byte 7 gives a tid length of 15, so lengthIndex is 23. A content length
                ' of 10 then gives 23 + 2 + 10 + 1 + 2 = 38 bytes, which includes one byte between
                ' the content and the tail.
                Dim packetLength As Integer = lengthIndex + 2 + contentLength + 1 + endBytes.Length - index
                If index + packetLength > recBytes.Length Then Exit While
                ' The frame must end exactly in the two tail bytes, otherwise the rest of the
                ' buffer is treated as leftover.
                If recBytes(index + packetLength - 2) <> endBytes(0) OrElse recBytes(index + packetLength - 1) <> endBytes(1) Then Exit While
                Dim entirePacket(packetLength - 1) As Byte
                Array.Copy(recBytes, index, entirePacket, 0, packetLength)
                index += packetLength
                RaiseEvent RecEntirePacket(state, entirePacket)
            End While
            If index < recBytes.Length Then
                Dim rest(recBytes.Length - index - 1) As Byte
                Array.Copy(recBytes, index, rest, 0, rest.Length)
                RaiseEvent RecEntirePacketLog(state, rest, True)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassBatchEntirePacket_BatchEntirePacket")
        End Try
    End Sub
End Class
End Namespace
