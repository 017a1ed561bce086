' Splits an upload payload into a 16-bit acknowledgement serial from bytes 0–1, a command byte at
' index 2 and the rest as the data block, returning False after logging any exception.
Namespace GBPlatform
    Public Class ClassTrackRecorderGatherDataUpload
        Public Function FromBytes(ByVal data As Byte()) As Boolean
            Try
                Dim i As Integer = 0
                With Me
                    .AckSerialNo = GetWordFromByte(data, i)
                    i += 2
                    .Cmd = CType(data(i), EnumGBTrackRecordControlCmd)
                    i += 1
                    ' Holds data.Length - 3 bytes, so a 10-byte input gives a 7-byte block.
                    Dim tmp(data.Length - 2 - 1 - 1) As Byte
                    Array.Copy(data, i, tmp, 0, tmp.Length)
                    .DataBlock = tmp
                End With
                Return True
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderGatherUploadData")
            End Try
            Return False
        End Function
        Public Property AckSerialNo As UInt16
        Public Property Cmd As EnumGBTrackRecordControlCmd
        Public Property DataBlock() As Array

    End Class
End Namespace
