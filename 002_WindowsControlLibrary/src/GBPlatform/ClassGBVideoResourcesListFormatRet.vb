' Adds a 32-bit file size after the inherited resource-list layout. It sits at offset 24 in the
' BCD form (28 bytes total) and at offset 28 in the UTC form (32 bytes). Parsing runs the base
' reader first and reads the size only if it succeeds. The buffered overloads copy the longer
' window so the size bytes are included.
Namespace GBPlatform
Public Class ClassGBVideoResourcesListFormatRet
    Inherits ClassGBVideoResourcesListFormatReq
    Public Property fileSize As UInt32

#Region ""
    ''' <summary>
    ''' Overriding this overload makes the window 28 bytes. The base version would copy only 24, and
    ''' the length check in the override below would then return False.
    ''' </summary>
    Public Overrides Function FromBytes(ByVal recBytes() As Byte, ByVal startIndex As Int32) As Boolean
        Dim tmpBytes(0 To 27) As Byte

        Array.Copy(recBytes, startIndex, tmpBytes, 0, tmpBytes.Length)
        Return FromBytes(tmpBytes)
    End Function

    Public Overrides Function FromBytes(ByVal recBytes() As Byte) As Boolean
        If recBytes.Length < 28 Then
            Return False
        End If
        If MyBase.FromBytes(recBytes) Then
            Dim index As Int32 = 24
            fileSize = ModulePacket.GetInt32FromByteArray(recBytes, index)
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ToBytes() As Byte()
        Dim bytes() As Byte = MyBase.ToBytes()
        Dim index As Int32 = 24
        ' Grows the 24-byte base result by four slots for the size.
        ReDim Preserve bytes(0 To bytes.Length + 3)

        Dim tmpBytes() As Byte = ConvertInt32ToArray(fileSize)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        Return bytes
    End Function

    Public Overrides Function FromBytesUtc(ByVal recBytes() As Byte, ByVal startIndex As Int32) As Boolean
        Dim tmpBytes(0 To 31) As Byte

        Array.Copy(recBytes, startIndex, tmpBytes, 0, tmpBytes.Length)
        Return FromBytesUtc(tmpBytes)
    End Function

    Public Overrides Function FromBytesUtc(ByVal recBytes() As Byte) As Boolean
        If recBytes.Length < 32 Then
            Return False
        End If
        If MyBase.FromBytesUtc(recBytes) Then
            Dim index As Int32 = 28
            fileSize = ModulePacket.GetInt32FromByteArray(recBytes, index)
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ToBytesUtc() As Byte()
        Dim bytes() As Byte = MyBase.ToBytesUtc()
        Dim index As Int32 = 28
        ReDim Preserve bytes(0 To bytes.Length + 3)

        Dim tmpBytes() As Byte = ConvertInt32ToArray(fileSize)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        Return bytes
    End Function
#End Region

End Class
End Namespace
