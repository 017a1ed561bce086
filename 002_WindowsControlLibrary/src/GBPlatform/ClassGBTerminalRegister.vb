' Holds a terminal registration record and converts it to and from a message body. The body is
' laid out as province ID, city ID, then manufacturer ID, model and terminal ID at fixed widths, a
' colour byte, and the plate text filling the rest. ToBytes and FromBytes walk the same offsets in
' the same order, so changing one field's width means changing both. The SIM card number is not
' part of the body: FromBytes copies it from the message envelope, and ToBytes can append it to
' the plate text.
Imports ClassLibraryGB.GBPlatform

Namespace GBPlatform
Public Class ClassGBTerminalRegister
    ''' <summary>
    ''' 省域id(WORD(2 byte))
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SYID As UInt16
    ''' <summary>
    ''' 市域(WORD(2 byte))
    ''' </summary>
    ''' <remarks></remarks>
    Public Property XYID As UInt16
    ''' <summary>
    ''' 制造商ID(5 bytes)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ManufacturerID As String
    ''' <summary>
    ''' 终端型号(20 bytes)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TerminalModel As String
    ''' <summary>
    ''' 终端id(7 bytes)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Terminalid As String
    ''' <summary>
    ''' 车辆颜色(1 byte)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CarColor As EnumCarColor
    ''' <summary>
    ''' 车牌号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CarNo As String
    ''' <summary>
    ''' FromBytes fills this from the message envelope, and it reaches the body only when ToBytes is
    ''' called with isCombin.
    ''' </summary>
    Public Property SimCard As String

    Public Overrides Function ToString() As String
        With Me
            Return String.Format(".CarColor:{0}, .CarNo:{1}, .ManufacturerID:{2}, .SimCard:{3}, .SYID:{4}, .Terminalid:{5}, .TerminalModel:{6}, .XYID:{7}", _
                                 .CarColor, .CarNo, .ManufacturerID, .SimCard, .SYID, .Terminalid, .TerminalModel, .XYID)
        End With
    End Function

    ''' <summary>
    ''' The fixed part is 2+2+5+20+7+1 = 37 bytes, followed by the plate encoded in GBK, so a 7-byte
    ''' plate gives a 44-byte result. With isCombin, the plate text becomes the plate, a comma and
    ''' the SIM number, as in "X,123".
    ''' </summary>
    Public Function ToBytes(ByVal isCombin As Boolean) As Byte()
        Try
            Dim l As Integer = 0
            Dim carNoString As String = Me.CarNo
            If isCombin Then carNoString &= "," & Me.SimCard
            Dim carnobytes() As Byte = Text.Encoding.GetEncoding("GBK").GetBytes(carNoString)

            Dim result(37 + carnobytes.Length - 1) As Byte

            With Me
                ' The IDs are written high byte first, so 0x012C becomes 01 2C.
                result(l) = (.SYID >> 8) And &HFF
                l += 1
                result(l) = .SYID And &HFF

                l += 1
                result(l) = (.XYID >> 8) And &HFF
                l += 1
                result(l) = .XYID And &HFF

                l += 1
                ' The offset moves by the fixed widths 5, 20 and 7 whatever ConvertStringToArray
                ' returns, which keeps the later fields at fixed positions.
                Dim tmp() As Byte = ConvertStringToArray(.ManufacturerID, 5)
                Array.Copy(tmp, 0, result, l, tmp.Length)

                l += 5
                tmp = ConvertStringToArray(.TerminalModel, 20)
                Array.Copy(tmp, 0, result, l, tmp.Length)

                l += 20
                tmp = ConvertStringToArray(.Terminalid, 7)
                Array.Copy(tmp, 0, result, l, tmp.Length)

                l += 7
                result(l) = .CarColor
                l += 1
                tmp = carnobytes
                Array.Copy(tmp, 0, result, l, tmp.Length)

            End With
            Return result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ConvertToBytes")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads mc's body at the same offsets ToBytes writes. A body shorter than the 37-byte fixed
    ''' part throws, and the method returns False. The plate takes every byte after offset 37, so a
    ''' body built with isCombin would bring the comma and the SIM text into CarNo.
    ''' </summary>
    Public Function FromBytes(ByVal mc As ClassGBMsgContent, ByVal isWriteLog As Boolean) As Boolean
        Try
            Dim offset As Integer = 0
            With Me
                .SYID = GetWordFromByte(mc.Msgbody, offset)
                offset += 2
                .XYID = GetWordFromByte(mc.Msgbody, offset)
                offset += 2
                .ManufacturerID = GetStringFromByteArray(mc.Msgbody, 5, offset)
                offset += 5
                .TerminalModel = GetStringFromByteArray(mc.Msgbody, 20, offset)
                offset += 20
                .Terminalid = GetStringFromByteArray(mc.Msgbody, 7, offset)
                offset += 7
                .CarColor = mc.Msgbody(offset)
                offset += 1
                .CarNo = GetStringFromByteArray(mc.Msgbody, mc.Msgbody.Length - offset, offset)

                ' The SIM number comes from the message object rather than from the body bytes.
                .SimCard = mc.SimCard

                If isWriteLog Then My.Application.Log.WriteEntry(String.Format("TerminalRegister:{0},mc:{1}", .ToString, mc.ToString))
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalRegister")
        End Try

        Return Nothing
    End Function

End Class
End Namespace
