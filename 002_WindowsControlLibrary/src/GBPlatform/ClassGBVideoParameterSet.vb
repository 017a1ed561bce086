' Packs one set of video encoding parameters into a fixed 21-byte message. It holds the real-time
' stream block, the same fields for the stored stream, the 16-bit value of the nested OSD label
' set, and a sound-output flag. Fields are written back to back with a running index, so their
' order in ToBytes is the wire layout.
Namespace GBPlatform
Public Class ClassGBVideoParameterSet
    Public Property realStreamEncodeMode As EnumGBVideoRealStreamEncodeMode
    Public Property realStreamResolution As EnumGBVideoRealStreamResolution
    Public Property realStreamMainFrameInterval As Int16
    Public Property realStreamDstFrameRate As Byte
    Public Property realStreamDstEnCodeRate As Int32

    Public Property storeStreamEncodeMode As EnumGBVideoRealStreamEncodeMode
    Public Property storeStreamResolution As EnumGBVideoRealStreamResolution
    Public Property storeStreamMainFrameInterval As Int16
    Public Property storeStreamDstFrameRate As Byte
    Public Property storeStreamDstEncodeRate As Int32

    Public Property osdLabelCascadeSet As New ClassGBVideoOSDLabelSet
    Public Property isEnableSoundOutput As EnumGBIsBitAlert

    Public Function ToBytes() As Byte()
        ' Each stream block is 1 mode + 1 resolution + 2 interval + 1 frame rate + 4 bit rate = 9
        ' bytes. Two blocks make 18, plus 2 for the OSD value and 1 for sound gives 21.
        Dim sendBuf(0 To 20) As Byte
        Dim index As Int32 = 0
        sendBuf(index) = realStreamEncodeMode
        index += 1
        sendBuf(index) = realStreamResolution
        index += 1

        Dim tmpBytes() As Byte = ConvertShortToArray(realStreamMainFrameInterval)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        sendBuf(index) = realStreamDstFrameRate
        index += 1

        tmpBytes = ConvertInt32ToArray(realStreamDstEnCodeRate)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        sendBuf(index) = storeStreamEncodeMode
        index += 1
        sendBuf(index) = storeStreamResolution
        index += 1

        tmpBytes = ConvertShortToArray(storeStreamMainFrameInterval)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        sendBuf(index) = storeStreamDstFrameRate
        index += 1

        tmpBytes = ConvertInt32ToArray(storeStreamDstEncodeRate)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        tmpBytes = ConvertShortToArray(osdLabelCascadeSet.ToShort)
        Array.Copy(tmpBytes, 0, sendBuf, index, tmpBytes.Length)
        index += tmpBytes.Length

        ' The sound flag lands on index 20, the last slot, so any added field needs the buffer
        ' enlarged.
        sendBuf(index) = isEnableSoundOutput

        Return sendBuf
    End Function

End Class
End Namespace
