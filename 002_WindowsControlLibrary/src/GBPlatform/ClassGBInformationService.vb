' Holds one information record and converts it to and from a byte layout of one type byte, a
' two-byte length, then the encoded text. Setting Information recomputes InfoLen, so ToBytes can
' size its buffer from InfoLen. Both conversions log any exception and return False or Nothing
' instead of throwing.
Namespace GBPlatform
Public Class ClassGBInformationService
    Private infoTypeValue As Byte
    Public Property InfoType() As Byte
        Get
            Return infoTypeValue
        End Get
        Set(ByVal value As Byte)
            infoTypeValue = value
        End Set
    End Property
    Private infoLenValue As UInt16
    Public ReadOnly Property InfoLen() As UInt16
        Get
            Return infoLenValue
        End Get
    End Property
    Private informationValue As String
    Public Property Information() As String
        Get
            Return informationValue
        End Get
        Set(ByVal value As String)
            ' InfoLen counts encoded bytes, not characters; an encoding longer than 65535 bytes
            ' overflows the UInt16 and throws here.
            infoLenValue = ModulePacket.ConvertStringToArray(value).Length
            informationValue = value
        End Set
    End Property
    Public Function FromBytes(ByVal body() As Byte) As Boolean
        Try
            With Me
                Dim current As Integer = 0
                .InfoType = body(current)
                current = current + 1
                Dim dataLen As UInt16 = ModulePacket.GetWordFromByte(body, current)
                current = current + 2
                ' A length of zero gives an upper bound of -1, which is an empty array, so
                ' Information becomes the decoded empty byte array.
                Dim information(dataLen - 1) As Byte
                ' A body shorter than its declared length throws here and FromBytes returns False.
                Array.Copy(body, current, information, 0, information.Length)
                .Information = ModulePacket.GetStringFromByteArray(information)
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInformationService_FromBytes")
        End Try
        Return False
    End Function
    Public Function ToBytes() As Byte()
        Try
            ' For text encoding to 5 bytes, the buffer is 8 bytes: type at 0, length at 1 and 2,
            ' text at 3 through 7.
            Dim len As Integer = 3 + Me.InfoLen
            Dim parameterBytes(len - 1) As Byte
            Dim current As Integer = 0
            With Me
                parameterBytes(current) = .InfoType
                current = current + 1
                Dim lenBytes() As Byte = ModulePacket.ConvertShortToArray(.InfoLen)
                Array.Copy(lenBytes, 0, parameterBytes, current, 2)
                current = current + 2
                Dim infoBytes() As Byte = ModulePacket.ConvertStringToArray(.Information)
                Array.Copy(infoBytes, 0, parameterBytes, current, infoBytes.Length)
            End With
            Return parameterBytes
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInformationService_ToBytes")
        End Try
        Return Nothing
    End Function
End Class
End Namespace
