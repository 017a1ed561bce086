' Collects terminal parameters as ID/value pairs, one AddParameter call per parameter, and packs
' them into a send buffer that starts with a one-byte parameter count. Each overload either turns
' a settings object into bytes with its ToBytes or encodes a plain value, then appends the pair to
' the shared tpList. GetTerminalParameterForSend serializes whatever has been added so far, so
' parameters must be added before it is called. The list is never cleared, so a second call sends
' the earlier parameters again. QueryTerminalParameterACK goes the other way: it parses a query
' reply into a new list and passes the answered serial number to crcList.
Namespace GBPlatform
    ''' <summary>
    ''' 参数设置
    ''' </summary>
    Public Class ClassGBTerminalParameterManager
        ''' <summary>
        ''' Parameters are serialized in the order they were added. Nothing checks for duplicates,
        ''' so adding the same ID twice sends both entries.
        ''' </summary>
        Private tpList As List(Of ClassGBTerminalParameter)

        Public Sub New()
            tpList = New List(Of ClassGBTerminalParameter)
        End Sub

        ''' <summary>
        ''' 添加视频参数
        ''' </summary>
        Public Sub AddParameter(videoParaSet As ClassGBVideoTerminalSleepWakeModeSet)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.终端休眠唤醒模式设置
                ' Each settings-object overload fixes the parameter ID by the argument's type;
                ' only the value bytes come from the object.
                .ParameterValue = videoParaSet.ToBytes()
            End With
            tpList.Add(tp)

        End Sub

        ''' <summary>
        ''' 添加视频参数
        ''' </summary>
        Public Sub AddParameter(videoParaSet As ClassGBVideoAnalysisAlertSet)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.图像分析报警参数设置
                .ParameterValue = videoParaSet.ToBytes()
            End With
            tpList.Add(tp)

        End Sub

        ''' <summary>
        ''' 添加视频参数
        ''' </summary>
        Public Sub AddParameter(videoParaSet As ClassGBVideoParameterSet)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.音视频参数设置
                .ParameterValue = videoParaSet.ToBytes()
            End With
            tpList.Add(tp)

        End Sub

        ''' <summary>
        ''' 添加视频参数
        ''' </summary>
        Public Sub AddParameter(videoParaSet As ClassGBVideoParameterSetSingle)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.单独视频通道参数设置
                .ParameterValue = videoParaSet.ToBytes()
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 添加视频报警参数
        ''' </summary>
        Public Sub AddParameter(videoAlert As ClassGBVideoAlert)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.视频相关报警屏蔽字
                .ParameterValue = videoAlert.ToBytes()
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 添加特殊报警录像参数
        ''' </summary>
        Public Sub AddParameter(specialAlertSet As ClassGBSpecialAlertRecordParameterSet)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.特殊报警录像参数设置
                .ParameterValue = specialAlertSet.ToBytes()
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 添加音视频通道，列表
        ''' </summary>
        Public Sub AddParameter(avMapList As ClassGBAVChnanelList)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.音视频通道列表设置
                .ParameterValue = avMapList.ToBytes()
            End With
            tpList.Add(tp)
        End Sub


        ''' <summary>
        ''' Enum values here and in the next overloads use the same Int32 conversion as plain
        ''' integers. The ID comes from the caller and is not checked against the enum type.
        ''' </summary>
        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As EnumGBTerminalPhoneAction)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertInt32ToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As EnumGBCallTime)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertInt32ToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As EnumGBPositonUpType2)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertInt32ToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As EnumGBPositonUpType)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertInt32ToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As Int32)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertInt32ToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' Add Parameter in string
        ''' </summary>
        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As String)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                ' Strings use ConvertStringToArray, so the value length follows the string rather
                ' than a fixed width.
                .ParameterValue = ConvertStringToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As Short)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                .ParameterValue = ConvertShortToArray(para)
            End With
            tpList.Add(tp)
        End Sub

        Public Sub AddParameter(parameterId As EnumGBTerminalParameterID, para As EnumCarColor)
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = parameterId
                ' The car colour is sent as a single byte, not through the Int32 conversion.
                .ParameterValue = New Byte() {para}
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 添加控制设备参数
        ''' </summary>
        Public Sub AddParameterControlEquipment(parameterId As EnumGBTerminalParameterID, oc As Boolean, workTime As Byte, tempUpper As Byte, tempLower As Byte)
            ' The value is four bytes in this order: on/off flag, work time, upper temperature,
            ' lower temperature. The ID is always the external heating parameter.
            Dim tp As New ClassGBTerminalParameter
            With tp
                .ParameterID = EnumGBTerminalParameterID.设置外加热设备参数
                Dim offset As Integer = 0
                Dim buffer(3) As Byte
                buffer(offset) = ConvertBooleanToByte(oc) : offset += 1
                buffer(offset) = workTime : offset += 1
                buffer(offset) = tempUpper : offset += 1
                buffer(offset) = tempLower : offset += 1
                .ParameterValue = buffer
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 添加震动参数
        ''' </summary>
        Public Sub AddParameterZhenDong(parameterId As EnumGBTerminalParameterID, xAlert As Double, yAlert As Double, zAlert As Double, xWarning As Double, yWarning As Double, zWarning As Double)
            Dim tp As New ClassGBTerminalParameter
            ' Twelve bytes hold six 2-byte words, one per axis threshold.
            Dim buffer(11) As Byte
            With tp
                .ParameterID = EnumGBTerminalParameterID.设置震动报警阀值
                Dim offset As Integer = 0
                ' Warning thresholds for x, y and z are written first, then alert thresholds. This
                ' is the reverse of the argument order, where alerts come first.
                Dim tmp As Byte() = ConvertAlarm2Byte(xWarning)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                tmp = ConvertAlarm2Byte(yWarning)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                tmp = ConvertAlarm2Byte(zWarning)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                tmp = ConvertAlarm2Byte(xAlert)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                tmp = ConvertAlarm2Byte(yAlert)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                tmp = ConvertAlarm2Byte(zAlert)
                Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                offset += tmp.Length

                .ParameterValue = buffer
            End With
            tpList.Add(tp)
        End Sub

        ''' <summary>
        ''' 将数据转换为WORD格式
        ''' 转换方法：（数字 / 8） *2048 ,向0取整
        '''   范围：0-8
        ''' </summary>
        ''' <param name="alarm">区间在-8至8之间</param>
        Private Function ConvertAlarm2Byte(alarm As Double) As Byte()
            ' The value is scaled by 2048/8, so 2.5 becomes 640. Math.Round rounds midpoints to
            ' even, so -1.3 scaled to -332.8 becomes -333.
            Dim tmp As Short = Math.Round((alarm * 2048) / 8) '乘以2048，然后除以8，计算精度 ROUND
            ' The encoding is sign-magnitude, not two's complement. Bit 11 (2048) carries the sign
            ' and the low 11 bits carry the magnitude. Tracing -1.3: 2048 + 333 = 2381 = 0x094D.
            ' Tracing 2.5: 0 + 640 = 0x0280.
            Dim value As Short = IIf(tmp >= 0, 0, 1) '判断符号
            value = value << 11  '符号左移11位
            ' The magnitude is limited to 2047 so that it stays inside 11 bits, which means
            ' abs(alarm) of 8 is sent as 2047.
            value = value + Math.Min(CInt(Math.Abs(tmp)), 2047)  '计算带有符号的结果      
            Return ConvertShortToArray(value)
        End Function

        ''' <summary>
        ''' 获取所有设置好的参数，并打包，开始发送
        ''' </summary>
        Public Function GetTerminalParameterForSend(tid As String, crcList As ClassCrcSendByte) As Array
            Try
                ' ToBytes catches its own errors and returns Nothing, so Nothing here can come
                ' from either method.
                Return ToBytes()
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SetTerminalParaMeter")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' 将list:tpList转换为byte[]
        ''' </summary>
        Private Function ToBytes() As Byte()
            Try
                ' The count must fit in a byte. With more than 255 parameters the conversion
                ' throws, and the caught exception makes the method return Nothing.
                Dim pCount As Byte = tpList.Count
                Dim buffer(0) As Byte
                buffer(0) = pCount
                Dim offset As Int32 = 1
                ' The buffer grows by each parameter's encoding. An empty list gives the single
                ' byte 0. Two parameters of 6 and 8 bytes give 1 + 6 + 8 = 15 bytes.
                For Each tp As ClassGBTerminalParameter In tpList
                    Dim tmp As Byte() = tp.ToBytes()
                    Array.Resize(buffer, buffer.Length + tmp.Length)
                    Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                    offset += tmp.Length
                Next
                Return buffer
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalParametersToArray")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' 将list:tpList转换为byte[]
        ''' </summary>
        Private Function GetTerminalParametersToArray(ByVal ACKSerialNo As UInt16) As Array
            Try
                '1个字节的参数个数
                Dim pCount As Byte = tpList.Count
                Dim offset As Integer = 0
                ' The buffer holds 3 bytes: the answered serial number, high byte first, followed
                ' by the count. A serial of 0x1234 starts the buffer with 12 34.
                Dim buffer(2) As Byte '消息ID+个数
                buffer(offset) = (ACKSerialNo >> 8) And &HFF : offset += 1
                buffer(offset) = ACKSerialNo And &HFF : offset += 1
                buffer(offset) = pCount And &HFF : offset += 1 '参数个数
                For Each tp As ClassGBTerminalParameter In tpList
                    Dim tmp As Byte() = tp.ToBytes()
                    Array.Resize(buffer, buffer.Length + tmp.Length)
                    Array.Copy(tmp, 0, buffer, offset, tmp.Length)
                    offset += tmp.Length
                Next
                Return buffer
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalParametersToArray2")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' 解析查询的应答
        ''' </summary>
        Private Function GetTerminalParametersListACK(body As Byte(), ByRef serialNo As UInt16) As List(Of ClassGBTerminalParameter)
            Dim rtnList As New List(Of ClassGBTerminalParameter)
            Dim offset As Integer
            Dim result As Boolean
            Dim cmd As ClassGBTerminalParameter
            Try
                offset = 0
                ' The count byte is skipped rather than read. How many parameters are parsed
                ' depends only on the body length.
                serialNo = GetWordFromByte(body, offset) : offset += 2 '第1，2个字节：应答流水号
                offset += 1 '1个字节：应答参数个数
                ' The loop ends only when offset reaches the body length or a parse fails.
                ' GetTerminalParameter must therefore move offset past each parameter it reads.
                While offset < body.Length
                    cmd = New ClassGBTerminalParameter
                    result = cmd.GetTerminalParameter(body, offset)
                    If result Then
                        rtnList.Add(cmd)
                    Else
                        My.Application.Log.WriteEntry("GetTerminalParameter Error：" & BitConverter.ToString(body))
                        ' Parsing stops at the first parameter that fails. Parameters read before
                        ' it are still returned.
                        Exit While
                    End If
                End While
            Catch ex As Exception
                ' After an exception the method returns whatever was parsed so far. serialNo keeps
                ' its earlier value if the exception came before it was read.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalParametersListACK" & BitConverter.ToString(body) & "--" & serialNo)
            End Try
            Return rtnList
        End Function

        ''' <summary>
        ''' 查询参数返回后
        ''' </summary>
        Public Function QueryTerminalParameterACK(ByVal mc As ClassGBMsgContent, crcList As ClassCrcSendByte) As List(Of ClassGBTerminalParameter)
            Dim sn As UInt16
            Try
                Dim cmdList As List(Of ClassGBTerminalParameter) = GetTerminalParametersListACK(mc.Msgbody, sn)
                ' The parser does not throw, so this step runs even for a partial or empty list.
                ' sn stays 0 if the serial number could not be read.
                crcList.Remove(sn)
                Return cmdList
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "QueryTerminalParameterACK")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
