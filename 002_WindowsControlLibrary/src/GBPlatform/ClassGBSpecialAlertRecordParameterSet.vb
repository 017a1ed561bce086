' Packs three one-byte special-alarm recording settings into a fixed 3-byte array in declaration
' order; unset properties go out as their defaults 20, 5 and 1.
Namespace GBPlatform
Public Class ClassGBSpecialAlertRecordParameterSet
    Public Property recordStoreGate As Byte = 20
    Public Property recordContinueTime As Byte = 5
    Public Property flagStartTime As Byte = 1

    Public Function ToBytes() As Byte()
        Dim bytes(0 To 2) As Byte
        Dim index As Int32 = 0
        bytes(index) = recordStoreGate
        index += 1
        bytes(index) = recordContinueTime
        index += 1
        bytes(index) = flagStartTime
        Return bytes
    End Function
End Class
End Namespace
