Imports System.Text

Namespace Global.ClassLibraryGB
    ''' <summary>
    ''' Byte-level helpers for packets: GBK strings, big-endian integers, BCD digits and dates,
    ''' Unix-epoch times and hex-text parsing.
    ''' </summary>
    Public Module ModulePacket
        ''' <summary>
        ''' Unix epoch in UTC; the Utc functions count seconds or milliseconds from it.
        ''' </summary>
        Private ReadOnly UtcBase As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Private Function Gbk() As Encoding
            Return Encoding.GetEncoding("GBK")
        End Function

        Public Function ConvertStringToArray(ByVal s As String) As Byte()
            If s Is Nothing Then Return New Byte() {}
            Return Gbk().GetBytes(s)
        End Function

        ''' <summary>
        ''' Fixed-width field: cut to len bytes or zero-padded on the right, so "AB" with len 4
        ''' gives 41 42 00 00. A two-byte GBK character can be split at the boundary.
        ''' </summary>
        Public Function ConvertStringToArray(ByVal s As String, ByVal len As Integer) As Byte()
            Dim r(len - 1) As Byte
            Dim b() As Byte = ConvertStringToArray(s)
            Array.Copy(b, 0, r, 0, Math.Min(b.Length, len))
            Return r
        End Function

        ''' <summary>
        ''' Left-pads with '0' characters before fixing the width, so "12" with len 5 becomes
        ''' "00012"; a longer string keeps only its first len bytes.
        ''' </summary>
        Public Function ConvertStringToArrayPrefix(ByVal s As String, ByVal len As Integer) As Byte()
            If s Is Nothing Then s = ""
            Return ConvertStringToArray(s.PadLeft(len, "0"c), len)
        End Function

        Public Function GetStringFromByteArray(ByVal b() As Byte) As String
            If b Is Nothing Then Return ""
            Return GetStringFromByteArray(b, b.Length, 0)
        End Function

        ''' <summary>
        ''' Strips trailing NUL padding, which undoes the right padding of ConvertStringToArray(s,
        ''' len).
        ''' </summary>
        Public Function GetStringFromByteArray(ByVal b() As Byte, ByVal len As Integer, ByVal startIndex As Integer) As String
            Return Gbk().GetString(b, startIndex, len).TrimEnd(ChrW(0))
        End Function

        ''' <summary>
        ''' Two bytes, high first, from the low 16 bits: 0x1234 gives 12 34.
        ''' </summary>
        Public Function ConvertShortToArray(ByVal v As Integer) As Byte()
            Return New Byte() {CByte((v >> 8) And &HFF), CByte(v And &HFF)}
        End Function

        ''' <summary>
        ''' Four bytes, high first, from the low 32 bits: 258 gives 00 00 01 02.
        ''' </summary>
        Public Function ConvertInt32ToArray(ByVal v As Long) As Byte()
            Return New Byte() {CByte((v >> 24) And &HFF), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
        End Function

        ''' <summary>
        ''' Eight bytes, most significant first.
        ''' </summary>
        Public Function ConvertLongToArray(ByVal v As ULong) As Byte()
            Dim r(7) As Byte
            For i As Integer = 0 To 7
                r(i) = CByte((v >> (56 - 8 * i)) And &HFFUL)
            Next
            Return r
        End Function

        Public Function GetShortFromByteArray(ByVal b() As Byte, ByVal startIndex As Integer) As UShort
            Return GetWordFromByte(b, startIndex)
        End Function

        Public Function GetWordFromByte(ByVal b() As Byte, ByVal startIndex As Integer) As UShort
            ' Big-endian read: bytes 01 02 give 258.
            Return CUShort((CInt(b(startIndex)) << 8) Or b(startIndex + 1))
        End Function

        Public Function GetDWordFromByte(ByVal b() As Byte, ByVal startIndex As Integer) As UInteger
            ' Each byte is widened to ULong before shifting, so a first byte of 0x80 or more can't
            ' overflow Integer.
            Return CUInt((CULng(b(startIndex)) << 24) Or (CULng(b(startIndex + 1)) << 16) Or (CULng(b(startIndex + 2)) << 8) Or b(startIndex + 3))
        End Function

        Public Function GetDWordFromByteUlong(ByVal b() As Byte, ByVal startIndex As Integer) As ULong
            Return GetDWordFromByte(b, startIndex)
        End Function

        Public Function GetInt32FromByteArray(ByVal b() As Byte, ByVal startIndex As Integer) As Integer
            Dim v As Long = GetDWordFromByte(b, startIndex)
            ' Reinterprets the unsigned value as two's complement: FF FF FF FE reads as
            ' 4294967294, minus 2^32 gives -2.
            If v > Integer.MaxValue Then v -= &H100000000L
            Return CInt(v)
        End Function

        ''' <summary>
        ''' Reverses the 8 big-endian bytes so BitConverter, reading in machine order on a
        ''' little-endian machine, gets the intended value.
        ''' </summary>
        Public Function GetLongFromByte(ByVal b() As Byte, ByVal startIndex As Integer) As Long
            Dim r(7) As Byte
            Array.Copy(b, startIndex, r, 0, 8)
            Array.Reverse(r)
            Return BitConverter.ToInt64(r, 0)
        End Function

        ''' <summary>
        ''' Little-endian read: walks from the last byte down, so b(startIndex) ends up as the
        ''' lowest byte.
        ''' </summary>
        Public Function GetULongFromByteLittle(ByVal b() As Byte, ByVal startIndex As Integer) As ULong
            Dim r As ULong = 0
            For i As Integer = 7 To 0 Step -1
                r = (r << 8) Or b(startIndex + i)
            Next
            Return r
        End Function

        ''' <summary>
        ''' Packs two hex digits per byte and pads an odd-length string with a leading 0: "123"
        ''' becomes 01 23. Any non-hex character throws.
        ''' </summary>
        Public Function GetBCDArray(ByVal s As String) As Byte()
            If s Is Nothing Then s = ""
            If s.Length Mod 2 = 1 Then s = "0" & s
            Dim r(s.Length \ 2 - 1) As Byte
            For i As Integer = 0 To r.Length - 1
                r(i) = CByte((Convert.ToInt32(s(2 * i).ToString, 16) << 4) Or Convert.ToInt32(s(2 * i + 1).ToString, 16))
            Next
            Return r
        End Function

        ''' <summary>
        ''' Pads to len digits, then keeps only the last len, so 123456 with len 4 gives 34 56. On
        ''' failure it logs and returns len \ 2 zero bytes.
        ''' </summary>
        Public Function GetBCDArray(ByVal v As Object, ByVal len As Integer, ByVal logSrc As String) As Byte()
            Try
                Dim s As String = CStr(v).PadLeft(len, "0"c)
                Return GetBCDArray(s.Substring(s.Length - len))
            Catch ex As Exception
                Global.WindowsControlLibrary.My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetBCDArray:" & logSrc)
            End Try
            Return New Byte(len \ 2 - 1) {}
        End Function

        ''' <summary>
        ''' Writes each byte's two nibbles as decimal text; a nibble above 9 writes two digits, as
        ''' 0x1A gives "110", so the length stays 2 * len only for valid BCD.
        ''' </summary>
        Public Function GetDateBCDStr(ByVal b() As Byte, ByVal len As Integer, ByVal startIndex As Integer) As String
            Dim sb As New StringBuilder
            For i As Integer = startIndex To startIndex + len - 1
                sb.Append((b(i) >> 4).ToString).Append((b(i) And &HF).ToString)
            Next
            Return sb.ToString
        End Function

        Public Function GetBCDStr(ByVal b() As Byte) As String
            Return GetDateBCDStr(b, b.Length, 0)
        End Function

        ''' <summary>
        ''' digits counts decimal digits, read two per byte from the start.
        ''' </summary>
        Public Function GetBCDStr(ByVal b() As Byte, ByVal digits As Integer) As String
            Return GetDateBCDStr(b, digits \ 2, 0)
        End Function

        Public Function GetBCDStr(ByVal b() As Byte, ByVal len As Integer, ByVal startIndex As Integer) As String
            Return GetDateBCDStr(b, len, startIndex)
        End Function

        ''' <summary>
        ''' yyyyMMddHHmmss packs into 7 BCD bytes, year first.
        ''' </summary>
        Public Function ConvertDateToBcdFullYear(ByVal d As Date) As Byte()
            Return GetBCDArray(d.ToString("yyyyMMddHHmmss"))
        End Function

        ''' <summary>
        ''' Floored milliseconds since the epoch; d is converted to UTC first, so a Local or
        ''' Unspecified kind is taken as local time.
        ''' </summary>
        Public Function ConvertDateToUtcMs(ByVal d As Date) As Long
            Return CLng(Math.Floor((d.ToUniversalTime - UtcBase).TotalMilliseconds))
        End Function

        ''' <summary>
        ''' Inverse of ConvertDateToUtcMs, returned as local time.
        ''' </summary>
        Public Function GetDateFromUtcMs(ByVal ms As Long) As Date
            Return UtcBase.AddMilliseconds(ms).ToLocalTime
        End Function

        ''' <summary>
        ''' Floored seconds since the epoch, with the same UTC conversion as the millisecond form.
        ''' </summary>
        Public Function ConvertDateToUtc(ByVal d As Date) As Long
            Return CLng(Math.Floor((d.ToUniversalTime - UtcBase).TotalSeconds))
        End Function

        Public Function GetDateFromUtc(ByVal seconds As Long) As Date
            Return UtcBase.AddSeconds(seconds).ToLocalTime
        End Function

        ''' <summary>
        ''' Reads an 8-byte big-endian second count.
        ''' </summary>
        Public Function GetDateFromUtc(ByVal b() As Byte, ByVal startIndex As Integer) As Date
            Return GetDateFromUtc(GetLongFromByte(b, startIndex))
        End Function

        ''' <summary>
        ''' Reads consecutive hex pairs with no separators; a lone trailing character is dropped, so
        ''' "ABC" gives just AB.
        ''' </summary>
        Public Function ConvertHexStringToArray1(ByVal s As String) As Byte()
            If s Is Nothing Then Return New Byte() {}
            Dim r(s.Length \ 2 - 1) As Byte
            For i As Integer = 0 To r.Length - 1
                r(i) = Convert.ToByte(s.Substring(2 * i, 2), 16)
            Next
            Return r
        End Function

        ''' <summary>
        ''' Accepts hex tokens split by space, dash, comma, tab or line breaks and skips empty ones:
        ''' "0A-FF,1" gives 0A FF 01.
        ''' </summary>
        Public Function ConvertHexStringToArray(ByVal s As String) As Byte()
            If s Is Nothing Then Return New Byte() {}
            Dim parts() As String = s.Split(New Char() {" "c, "-"c, ","c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim r(parts.Length - 1) As Byte
            For i As Integer = 0 To parts.Length - 1
                r(i) = Convert.ToByte(parts(i), 16)
            Next
            Return r
        End Function

        ''' <summary>
        ''' Binary digits, eight per byte once spaces are removed; fewer than 8 leftover bits are
        ''' dropped.
        ''' </summary>
        Public Function ConvertHexStringToArray3(ByVal s As String) As Byte()
            If s Is Nothing Then Return New Byte() {}
            Dim bits As String = s.Replace(" ", "")
            Dim r(bits.Length \ 8 - 1) As Byte
            For i As Integer = 0 To r.Length - 1
                r(i) = Convert.ToByte(bits.Substring(8 * i, 8), 2)
            Next
            Return r
        End Function

        Public Function GetUInt32FromByteArray(ByVal b() As Byte, ByVal startIndex As Integer) As UInteger
            Return GetDWordFromByte(b, startIndex)
        End Function

        ''' <summary>
        ''' Plain ASCII decode with trailing NULs stripped; bytes above 0x7F become '?'.
        ''' </summary>
        Public Function GetStringFromByteArrayAscii(ByVal b() As Byte, ByVal len As Integer, ByVal startIndex As Integer) As String
            Return Encoding.ASCII.GetString(b, startIndex, len).TrimEnd(ChrW(0))
        End Function

        ''' <summary>
        ''' Two-digit year, so the date fills 6 BCD bytes.
        ''' </summary>
        Public Function ConvertDateToBcd(ByVal d As Date) As Byte()
            Return GetBCDArray(d.ToString("yyMMddHHmmss"))
        End Function

        ''' <summary>
        ''' Expects 6 BCD bytes; ParseExact throws if they don't form a valid date.
        ''' </summary>
        Public Function GetDateFromBCDStrYYMMDDHHmmss(ByVal b() As Byte, ByVal startIndex As Integer) As Date
            Return Date.ParseExact(GetDateBCDStr(b, 6, startIndex), "yyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetDateFromBCDStrYYMMDDHHmm(ByVal b() As Byte, ByVal startIndex As Integer) As Date
            Return Date.ParseExact(GetDateBCDStr(b, 5, startIndex), "yyMMddHHmm", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Non-throwing form: False when the bytes don't read as a valid yyMMddHHmmss date or the
        ''' range runs past the array.
        ''' </summary>
        Public Function ConvertBcdHexToDateTry(ByVal b() As Byte, ByVal len As Integer, ByVal startIndex As Integer, ByRef d As Date) As Boolean
            Try
                Dim s As String = GetDateBCDStr(b, len, startIndex)
                Return Date.TryParseExact(s, "yyMMddHHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads the first 4 bytes as an 8-digit year, month and day.
        ''' </summary>
        Public Function ConvertBcdHexToDateYYYYMMDD(ByVal b() As Byte) As Date
            Return Date.ParseExact(GetDateBCDStr(b, 4, 0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' d must not precede the epoch, since CULng throws on a negative second count.
        ''' </summary>
        Public Function ConvertDateToUtcBytes(ByVal d As Date) As Byte()
            Return ConvertLongToArray(CULng(ConvertDateToUtc(d)))
        End Function

        ''' <summary>
        ''' Parses BCD digits as decimal, so 00 12 34 gives 1234.
        ''' </summary>
        Public Function ConvertBcdToUInt(ByVal b() As Byte, ByVal startIndex As Integer, ByVal len As Integer) As UInteger
            Return CUInt(GetDateBCDStr(b, len, startIndex))
        End Function

        ''' <summary>
        ''' XOR of all bytes; an empty array gives 0.
        ''' </summary>
        Public Function GetXorCrcBasic(ByVal b() As Byte) As Byte
            Dim r As Byte = 0
            For Each x As Byte In b
                r = r Xor x
            Next
            Return r
        End Function

        ''' <summary>
        ''' Expects 7 BCD bytes with a four-digit year first.
        ''' </summary>
        Public Function GetDateFromBCDStr(ByVal b() As Byte, ByVal startIndex As Integer) As Date
            Return Date.ParseExact(GetDateBCDStr(b, 7, startIndex), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' IEEE single-precision bytes in big-endian order whatever the machine's byte order.
        ''' </summary>
        Public Function ConvertSingleToArray(ByVal v As Single) As Byte()
            Dim r As Byte() = BitConverter.GetBytes(v)
            If BitConverter.IsLittleEndian Then Array.Reverse(r)
            Return r
        End Function

        ''' <summary>
        ''' Total distance that ModuleMapx computes over the message list, returned as Decimal.
        ''' </summary>
        Public Function GetDistanceFromSmList(ByVal smList As List(Of Global.WindowsControlLibrary.ClassSendMsg)) As Decimal
            Return CDec(Global.WindowsControlLibrary.Mapx.ModuleMapx.GetDistance(smList))
        End Function
    End Module
End Namespace
