Imports WindowsControlLibrary.GBPlatform

Namespace Global.ClassLibraryGB
    Public Module ModuleUpPlatform
        ''' <summary>
        ''' Length field counts the unescaped frame: 22 header bytes, the body and 4 more, matching
        ''' the 2-byte CRC and the two frame markers added when escaping, so a 10-byte body gives
        ''' 36.
        ''' </summary>
        Public Function BatchMsgHeadCombinUpPlatForm(ByVal msgId As GBUpPlatFormDataType, ByVal serialNo As UInteger, ByVal centerId As UInteger, ByVal isEncrypt As EnumGBIsEncrypt, ByVal key As UInteger, ByVal versionMinor As Byte, ByVal versionPatch As Byte, ByVal bodyLen As Integer) As Byte()
            Dim head As New List(Of Byte)
            head.AddRange(ConvertInt32ToArray(22 + bodyLen + 4))
            head.AddRange(ConvertInt32ToArray(serialNo))
            head.AddRange(ConvertShortToArray(msgId))
            head.AddRange(ConvertInt32ToArray(centerId))
            ' First version byte is fixed at 1.
            head.Add(1)
            head.Add(versionMinor)
            head.Add(versionPatch)
            head.Add(CByte(isEncrypt))
            head.AddRange(ConvertInt32ToArray(key))
            Return head.ToArray
        End Function

        ''' <summary>
        ''' CRC covers header and body and is appended high byte first. Every byte, CRC included, is
        ''' then escaped so 0x5B and 0x5D appear only as the frame start and end: 5B becomes 5A 01,
        ''' 5A becomes 5A 02, 5D becomes 5E 01, 5E becomes 5E 02.
        ''' </summary>
        Public Function GetEscapeBasicPacketUpPlatform(ByVal header() As Byte, ByVal body() As Byte) As Byte()
            Dim data As New List(Of Byte)(header)
            data.AddRange(body)
            Dim crc As UShort = GetCrc16(data.ToArray)
            data.Add(CByte(crc >> 8))
            data.Add(CByte(crc And &HFF))
            Dim r As New List(Of Byte)
            r.Add(&H5B)
            For Each b As Byte In data
                Select Case b
                    Case &H5B
                        r.Add(&H5A) : r.Add(1)
                    Case &H5A
                        r.Add(&H5A) : r.Add(2)
                    Case &H5D
                        r.Add(&H5E) : r.Add(1)
                    Case &H5E
                        r.Add(&H5E) : r.Add(2)
                    Case Else
                        r.Add(b)
                End Select
            Next
            r.Add(&H5D)
            Return r.ToArray
        End Function

        ''' <summary>
        ''' Reverses that escaping; a 5A or 5E not followed by 01 or 02, or sitting last, is kept as
        ''' is, and frame markers pass through unchanged.
        ''' </summary>
        Public Function GetUnEscapPF(ByVal b() As Byte) As Array
            Dim r As New List(Of Byte)(b.Length)
            Dim i As Integer = 0
            While i < b.Length
                If (b(i) = &H5A OrElse b(i) = &H5E) AndAlso i + 1 < b.Length AndAlso (b(i + 1) = 1 OrElse b(i + 1) = 2) Then
                    If b(i) = &H5A Then
                        r.Add(If(b(i + 1) = 1, CByte(&H5B), CByte(&H5A)))
                    Else
                        r.Add(If(b(i + 1) = 1, CByte(&H5D), CByte(&H5E)))
                    End If
                    i += 2
                Else
                    r.Add(b(i))
                    i += 1
                End If
            End While
            Return r.ToArray
        End Function

        ''' <summary>
        ''' Joins key:=value pairs with semicolons; vehicleColor and transType must convert to
        ''' Integer or CInt throws.
        ''' </summary>
        Public Function ConvertVehicleStatusInfoToString(ByVal vin As String, ByVal vehicleColor As Object, ByVal vehicleType As Object, ByVal transType As Object, ByVal vehicleNationality As Object, ByVal owersId As Object, ByVal owersName As Object, ByVal owersTel As Object) As String
            Return String.Format("VIN:={0};VEHICLE_COLOR:={1};VEHICLE_TYPE:={2};TRANS_TYPE:={3};VEHICLE_NATIONALITY:={4};OWERS_ID:={5};OWERS_NAME:={6};OWERS_TEL:={7}",
                                 vin, CInt(vehicleColor), vehicleType, CInt(transType), vehicleNationality, owersId, owersName, owersTel)
        End Function

        ''' <summary>
        ''' CRC-16 with polynomial 0x1021 and initial value 0xFFFF, most significant bit first and
        ''' no final XOR.
        ''' </summary>
        Private Function GetCrc16(ByVal data() As Byte) As UShort
            Dim crc As Integer = &HFFFF
            For Each b As Byte In data
                crc = crc Xor (CInt(b) << 8)
                For j As Integer = 0 To 7
                    If (crc And &H8000) <> 0 Then
                        crc = ((crc << 1) Xor &H1021) And &HFFFF
                    Else
                        crc = (crc << 1) And &HFFFF
                    End If
                Next
            Next
            Return CUShort(crc)
        End Function
    End Module
End Namespace
