' Converts between host values and the recorder's byte frames carried inside platform messages.
' Outgoing settings (the current clock, a 24-bit spc value, the Vin/Vno/VNoType strings, the
' driverCode/driverID strings) are packed into a payload. EscapeRecorderData wraps that payload in
' an AA 75 frame with a length, an XOR check and a leading command byte. Each setting is then sent
' either by terminal id through a ClassTerminalManager or through the shared smt sender with an
' acknowledgement requested. Incoming buffers go through UnEscapeRecorderData, which finds 55 7A
' frames, checks them and reports each one through an event.
Imports System.IO.Ports


Namespace GBPlatform
    Public Class ClassTrackRecorderManager
        ''' <summary>
        ''' Shared by every overload that takes a ClassGBMsgContent; the terminal-id overloads use
        ''' the passed ClassTerminalManager instead.
        ''' </summary>
        Private smt As New ClassSendMsgToTerminal()
        ''' <summary>
        ''' Decodes records laid back to back. FromBytes receives i by reference, and the loop ends
        ''' only once those calls have moved i to the end of data. Any exception stops the walk, and
        ''' the records already parsed are returned.
        ''' </summary>
        Public Function CmdGetTrackRecorderSpeedBlock(ByVal data As Byte()) As List(Of ClassTrackRecorderSpeedBlock)
            Dim tmpList As New List(Of ClassTrackRecorderSpeedBlock)()
            Try
                Dim i As Integer = 0
                Dim res As Boolean
                While i < data.Length
                    Dim blc As New ClassTrackRecorderSpeedBlock
                    res = blc.FromBytes(data, i)
                    If res Then
                        tmpList.Add(blc)
                    End If
                End While
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderSpeedBlock")
            End Try
            Return tmpList
        End Function
        ''' <summary>
        ''' Same walk as the speed blocks, with each record decoded by
        ''' ClassTrackRecorderSingleDriverOverTime.FromBytes.
        ''' </summary>
        Public Function CmdGetTrackRecorderSingleDriverOverTime(ByVal data As Byte()) As List(Of ClassTrackRecorderSingleDriverOverTime)
            Dim tmpList As New List(Of ClassTrackRecorderSingleDriverOverTime)()
            Try
                Dim i As Integer = 0
                Dim res As Boolean
                While i < data.Length
                    Dim blc As New ClassTrackRecorderSingleDriverOverTime
                    res = blc.FromBytes(data, i)
                    If res Then
                        tmpList.Add(blc)
                    End If
                End While
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderSingleDriverOverTime")
            End Try
            Return tmpList
        End Function
        ''' <summary>
        ''' Each mileage record takes eight bytes. With 17 bytes, two records are parsed and the
        ''' third throws at index 17; that is logged and the two records are still returned.
        ''' </summary>
        Public Function CmdGetTrackRecorderMileData(ByVal data As Byte()) As List(Of ClassTrackRecorderMileDataBloack)
            Dim tmpList As New List(Of ClassTrackRecorderMileDataBloack)()
            Try
                Dim i As Integer = 0
                Dim res As Boolean
                While i < data.Length
                    Dim blc As New ClassTrackRecorderMileDataBloack
                    res = blc.FromBytes(data, i)
                    If res Then
                        tmpList.Add(blc)
                    End If
                End While
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderMileData")
            End Try
            Return tmpList
        End Function
        ''' <summary>
        ''' Packs the low 24 bits of spc big-endian into three bytes and drops any higher bits; for
        ''' example, 3600 = &amp;H000E10 gives 00 0E 10.
        ''' </summary>
        Private Function CmdBatchVehicleSpecification(ByVal spc As Int32) As Array
            Dim data(2) As Byte
            Try
                Dim i As Integer = 0
                data(i) = CByte(spc >> 16 And &HFF)
                i += 1
                data(i) = CByte(spc >> 8 And &HFF)
                i += 1
                data(i) = CByte(spc And &HFF)
                i += 1
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdBatchVehicleSpecification")
            End Try
            Return data
        End Function
        ''' <summary>
        ''' Reads the first three bytes big-endian, so 00 0E 10 returns 3600 and any later bytes are
        ''' ignored. With fewer than three bytes, the exception is logged and the value accumulated
        ''' so far is returned.
        ''' </summary>
        Public Function CmdGetTrackRecorderVehicleSpecification(ByVal data As Byte()) As Int32
            Dim tmpSpc As Int32 = 0
            Try
                Dim i As Integer = 0
                tmpSpc += data(i)
                i += 1
                tmpSpc <<= 8
                tmpSpc += data(i)
                i += 1
                tmpSpc <<= 8
                tmpSpc += data(i)
                i += 1
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetTrackRecorderVehicleSpecification")
            End Try
            Return tmpSpc
        End Function
        ''' <summary>
        ''' Builds 6 BCD bytes from the local clock in the order year, month, day, hour, minute, second.
        ''' </summary>
        Private Function CmdBatchClockData() As Array
            ' If ConvertDateToBcd throws, this six-byte array is returned still zeroed.
            Dim data(5) As Byte
            Try
                data = ConvertDateToBcd(Now)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdBatchClockData")
            End Try
            Return data
        End Function
        ''' <summary>
        ''' Sends the framed current-clock payload to terminalId through tm as a 行驶记录仪参数下传命令
        ''' message.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal terminalId As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte)
            Try
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置记录仪时钟
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, CmdBatchClockData())
                tm.SendMsgToTerminal(EnumGBMsgDefine.行驶记录仪参数下传命令, terminalId, msgContentData, crcList)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置记录仪时钟")
            End Try
        End Sub
        ''' <summary>
        ''' Same clock setting, sent through smt to mc.SimCard over mc.TITCP with an acknowledgement
        ''' requested.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte)
            Try
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置记录仪时钟
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, CmdBatchClockData())
                smt.BatchSendMsg(EnumGBMsgDefine.行驶记录仪参数下传命令, mc.SimCard, msgContentData, mc.TITCP, crcList, EnumGBIsNeedAck.Yes)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置记录仪时钟")
            End Try
        End Sub



        ''' <summary>
        ''' Sends the low 24 bits of spc as the 设置车辆特征系数 payload to terminalId via tm; for example,
        ''' spc = 3600 frames the bytes 00 0E 10.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal terminalId As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal spc As Int32)
            Try
                Dim dataBlocks As Array
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置车辆特征系数
                dataBlocks = CmdBatchVehicleSpecification(spc)
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                tm.SendMsgToTerminal(EnumGBMsgDefine.行驶记录仪参数下传命令, terminalId, msgContentData, crcList)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置车辆特征系数")
            End Try
        End Sub
        ''' <summary>
        ''' Same 24-bit payload, routed through smt to mc.SimCard over mc.TITCP with an
        ''' acknowledgement requested.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte, ByVal spc As Int32)
            Try
                Dim dataBlocks As Array
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置车辆特征系数
                dataBlocks = CmdBatchVehicleSpecification(spc)
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                smt.BatchSendMsg(EnumGBMsgDefine.行驶记录仪参数下传命令, mc.SimCard, msgContentData, mc.TITCP, crcList, EnumGBIsNeedAck.Yes)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置车辆特征系数")
            End Try
        End Sub

        ''' <summary>
        ''' Serialises vin, vno and vtype with ClassTrackRecorderVINVnoVtype.ToBytes and sends them
        ''' framed under 设置记录仪中车辆VIN号车牌号分类 via tm.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal terminalId As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal vin As String, ByVal vno As String, ByVal vtype As String)
            Try
                Dim dataBlocks As Byte()
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置记录仪中车辆VIN号车牌号分类
                Dim vnb As New ClassTrackRecorderVINVnoVtype() With {.Vin = vin, .Vno = vno, .VNoType = vtype}
                dataBlocks = vnb.ToBytes()
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                tm.SendMsgToTerminal(EnumGBMsgDefine.行驶记录仪参数下传命令, terminalId, msgContentData, crcList)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置记录仪中车辆VIN号车牌号分类")
            End Try
        End Sub
        ''' <summary>
        ''' smt-routed counterpart of the overload above, requesting an acknowledgement.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte, ByVal vin As String, ByVal vno As String, ByVal vtype As String)
            Try
                Dim dataBlocks As Byte()
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置记录仪中车辆VIN号车牌号分类
                Dim vnb As New ClassTrackRecorderVINVnoVtype() With {.Vin = vin, .Vno = vno, .VNoType = vtype}
                dataBlocks = vnb.ToBytes()
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                smt.BatchSendMsg(EnumGBMsgDefine.行驶记录仪参数下传命令, mc.SimCard, msgContentData, mc.TITCP, crcList, EnumGBIsNeedAck.Yes)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "设置记录仪中车辆VIN号车牌号分类")
            End Try
        End Sub
        ''' <summary>
        ''' Serialises driverCode and driverID with ClassTrackRecorderDriverCodeDataBlock.ToBytes
        ''' and sends them framed under 设置驾驶员代码驾驶证号码 via tm.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal terminalId As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal driverCode As String, ByVal driverID As String)
            Try
                Dim dataBlocks As Byte()
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置驾驶员代码驾驶证号码
                Dim dcb As New ClassTrackRecorderDriverCodeDataBlock() With {.DriverCode = driverCode, .DriverID = driverID}
                dataBlocks = dcb.ToBytes()
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                tm.SendMsgToTerminal(EnumGBMsgDefine.行驶记录仪参数下传命令, terminalId, msgContentData, crcList)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTrackRecordUpdata")
            End Try
        End Sub
        ''' <summary>
        ''' smt-routed counterpart, requesting an acknowledgement.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte, ByVal driverCode As String, ByVal driverID As String)
            Try
                Dim dataBlocks As Byte()
                Dim cmd As EnumGBTrackRecordControlCmd
                cmd = EnumGBTrackRecordControlCmd.设置驾驶员代码驾驶证号码
                Dim dcb As New ClassTrackRecorderDriverCodeDataBlock() With {.DriverCode = driverCode, .DriverID = driverID}
                dataBlocks = dcb.ToBytes()
                Dim msgContentData As Byte() = EscapeRecorderData(cmd, dataBlocks)
                smt.BatchSendMsg(EnumGBMsgDefine.行驶记录仪参数下传命令, mc.SimCard, msgContentData, mc.TITCP, crcList, EnumGBIsNeedAck.Yes)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTrackRecordUpdata")
            End Try
        End Sub
        ''' <summary>
        ''' Unlike the setting overloads, the payload here is only the single command byte with no
        ''' AA 75 frame, and the message type is 行驶记录仪数据采集命令.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal terminalid As String, ByVal tm As ClassTerminalManager, ByVal crcList As ClassCrcSendByte, ByVal cmd As EnumGBTrackRecordControlCmd)
            Try
                Dim msgContentData(0) As Byte
                ' Only the enum's value, narrowed to one byte, is sent.
                msgContentData(0) = cmd
                tm.SendMsgToTerminal(EnumGBMsgDefine.行驶记录仪数据采集命令, terminalid, msgContentData, crcList)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTrackRecordUpdata")
            End Try
        End Sub
        ''' <summary>
        ''' Same one-byte request, sent via smt with an acknowledgement requested.
        ''' </summary>
        Public Sub CmdTrackRecordGatherUpdata(ByVal mc As ClassGBMsgContent, ByVal crcList As ClassCrcSendByte, ByVal cmd As EnumGBTrackRecordControlCmd)
            Try
                Dim msgContentData(0) As Byte
                msgContentData(0) = cmd
                smt.BatchSendMsg(EnumGBMsgDefine.行驶记录仪数据采集命令, mc.SimCard, msgContentData, mc.TITCP, crcList, EnumGBIsNeedAck.Yes)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdTrackRecordUpdata")
            End Try
        End Sub

        ''' <summary>
        ''' Splits a received buffer into recorder frames and recurses on what follows each frame.
        ''' Bytes before the first 55 7A header are skipped, and the recursion ends once no header
        ''' remains, including when the remainder is empty. A frame with command &amp;HFA or
        ''' &amp;HFB is stepped over by five bytes and raises no event. Any other frame is copied,
        ''' checked and reported through recEntirePacket or recErrorPacket.
        ''' </summary>
        Public Sub UnEscapeRecorderData(ByVal data As Byte())
            Try
                Dim packHead As Int32 = FindPackHead(data)
                If packHead = -1 Then Exit Sub
                Dim i As Integer = packHead
                ' The command sits two bytes after the header, and bytes 3–4 after the header
                ' carry the payload length.
                Dim cmd As EnumGBTrackRecordControlCmd = CType(data(packHead + 2), EnumGBTrackRecordControlCmd)
                Select Case cmd
                    Case &HFA, &HFB
                        i += 5
                    Case Else
                        Dim lenth As UInt16 = GetWordFromByte(data, i + 3)
                        ' The frame size is six header bytes, then the payload, then one check
                        ' byte, so a length of 3 copies 10 bytes. A length that runs past the
                        ' buffer makes Array.Copy throw, which is logged and stops the recursion.
                        Dim abanPack(6 + lenth + 1 - 1) As Byte
                        Array.Copy(data, packHead, abanPack, 0, abanPack.Length)
                        Dim m As Integer = 0
                        Dim v As Byte = 0
                        ' The check byte is the XOR of every frame byte before it, the same value
                        ' that EscapeRecorderData appends.
                        While m < abanPack.Length - 1
                            v = DirectCast(v Xor abanPack(m), Byte)
                            m += 1
                        End While
                        If abanPack(abanPack.Length - 1) = v Then
                            RaiseEvent recEntirePacket(data, abanPack, cmd)
                        Else
                            RaiseEvent recErrorPacket(data, abanPack, cmd)
                        End If
                        i += abanPack.Length
                End Select
                ' Holds the remainder after the frame, or after the five skipped bytes; it may be
                ' empty.
                Dim re(data.Length - i - 1) As Byte
                Array.Copy(data, i, re, 0, re.Length)
                UnEscapeRecorderData(re)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "UnEscapeRecorderData")
            End Try
        End Sub
        ''' <summary>
        ''' Returns the index of the first &amp;H55 immediately followed by &amp;H7A, or -1 when
        ''' there is none, which includes buffers shorter than two bytes.
        ''' </summary>
        Private Function FindPackHead(ByVal data As Byte()) As Int32
            Dim index As Integer = 0
            Try
                While index < data.Length - 1

                    If (data(index) = &H55 And data(index + 1) = &H7A) Then
                        Return index
                    End If
                    index += 1
                End While
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindPackHead")
            End Try
            Return -1
        End Function
        ''' <summary>
        ''' Builds AA 75, cmd, a two-byte length from ConvertShortToArray, a zero byte, the payload
        ''' and an XOR check byte, then returns that frame with cmd prepended again. For example, a
        ''' 3-byte payload gives a 10-byte frame and an 11-byte result.
        ''' </summary>
        Private Function EscapeRecorderData(ByVal cmd As EnumGBTrackRecordControlCmd, ByVal data As Byte()) As Array
            Dim tmpData(6 + data.Length + 1 - 1) As Byte
            Try
                Dim i As Integer = 0
                tmpData(i) = &HAA
                i += 1
                tmpData(i) = &H75
                i += 1
                tmpData(i) = cmd
                i += 1
                ' A payload longer than 65535 bytes overflows this conversion; the exception is
                ' logged and the unprefixed, partly filled frame is returned.
                Dim lenth As UInt16 = data.Length
                Dim tmps As Byte() = ConvertShortToArray(lenth)
                tmpData(i) = tmps(0)
                i += 1
                tmpData(i) = tmps(1)
                ' Advancing by two leaves index 5 at zero; UnEscapeRecorderData likewise counts
                ' six bytes before the payload.
                i += 2
                If data.Length > 0 Then
                    Array.Copy(data, 0, tmpData, i, data.Length)
                    i += data.Length

                End If
                Dim j As Integer = 0
                Dim xorV As Byte = 0
                ' XORs every byte except the last slot, which is still zero and then receives the
                ' result.
                While j < tmpData.Length - 1
                    xorV = DirectCast(xorV Xor tmpData(j), Byte)
                    j += 1
                End While
                tmpData(i) = xorV
                ' tmps is reused as the output buffer, made one slot longer than the frame so that
                ' cmd can lead.
                Array.Resize(tmps, tmpData.Length + 1)
                tmps(0) = cmd
                Array.Copy(tmpData, 0, tmps, 1, tmpData.Length)
                Return tmps
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "EscapeRecorder")
            End Try
            Return tmpData
        End Function

#Region "事件"
        ''' <summary>
        ''' Raised when a frame's last byte equals the XOR of the bytes before it; sender is the
        ''' buffer scanned at that recursion level, and packet is the copied frame.
        ''' </summary>
        Public Event recEntirePacket(ByVal sender As Object, ByVal packet As Byte(), ByVal cmd As EnumGBTrackRecordControlCmd)
        ''' <summary>
        ''' Raised with the same arguments when the check byte does not match.
        ''' </summary>
        Public Event recErrorPacket(ByVal sender As Object, ByVal packet As Byte(), ByVal cmd As EnumGBTrackRecordControlCmd)
#End Region
    End Class
End Namespace
