Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Gzip compression and Base64 transport for text held as GBK bytes. ZipNs encodes text to GBK,
''' compresses it and Base64-encodes it, and FromBase64NoZip reverses the process. UnZip
''' decompresses only when the bytes start with the gzip magic, so plain GBK input also decodes. The
''' string-level functions log errors and return an empty string.
''' </summary>
Public Module ModuleZip
    Private ReadOnly GzipMagic() As Byte = {31, 139}

    Private Function Gbk() As Encoding
        Return Encoding.GetEncoding("GBK")
    End Function

    Public Function Zip(ByVal data() As Byte) As Byte()
        Using ms As New MemoryStream
            ' leaveOpen keeps ms usable after the gzip stream is disposed. That disposal must
            ' happen before ToArray so the gzip trailer has been written.
            Using gz As New GZipStream(ms, CompressionMode.Compress, True)
                gz.Write(data, 0, data.Length)
            End Using
            Return ms.ToArray
        End Using
    End Function

    Public Function UnZipBytes(ByVal data() As Byte) As Byte()
        Using src As New MemoryStream(data)
            Using gz As New GZipStream(src, CompressionMode.Decompress)
                Using dst As New MemoryStream
                    gz.CopyTo(dst)
                    Return dst.ToArray
                End Using
            End Using
        End Using
    End Function

    Public Function ZipNs(ByVal s As String, ByVal options As Base64FormattingOptions) As String
        Try
            Return Convert.ToBase64String(Zip(Gbk().GetBytes(If(s, ""))), options)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ZipNs")
        End Try
        Return ""
    End Function

    Public Function UnZip(ByVal data() As Byte, ByRef isZip As Boolean) As String
        Try
            ' isZip is set before decoding, so it is valid even when decoding then fails.
            isZip = data IsNot Nothing AndAlso data.Length >= 2 AndAlso data(0) = GzipMagic(0) AndAlso data(1) = GzipMagic(1)
            If isZip Then Return Gbk().GetString(UnZipBytes(data))
            Return Gbk().GetString(data)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UnZip")
        End Try
        Return ""
    End Function

    Public Function FromBase64NoZip(ByVal s As String, ByRef isZip As Boolean) As String
        Try
            ' An empty input returns before isZip is assigned, so the caller's value is kept.
            If String.IsNullOrEmpty(s) Then Return ""
            Return UnZip(Convert.FromBase64String(s), isZip)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FromBase64NoZip")
        End Try
        Return ""
    End Function
End Module
