' Encodes and decodes one terminal parameter entry laid out as a 4-byte ID, a 1-byte length and
' the value bytes, and turns a parameter's raw value into display text. GetTerminalParameter reads
' one entry at a cursor the caller holds and moves it forward, so a caller can loop over several
' entries in one body. ToBytes writes the same layout back. GetIDStr picks a unit or decoding from
' the parameter ID and uses GetAccNum for the signed vibration thresholds. Each method logs any
' exception and returns Nothing instead of throwing it.
Imports ClassLibraryGB.GBPlatform

Namespace GBPlatform
Public Class ClassGBTerminalParameter
    Public Property ParameterID As EnumGBTerminalParameterID
    Public ReadOnly Property ParameterLength As Byte
        Get
            ' The length comes from the value array, so it always matches the data. A value longer
            ' than 255 elements fails the conversion to Byte and throws.
            Return Me.ParameterValue.Length
        End Get
    End Property
    ''' <summary>
    ''' Declared as Array, but GetTerminalParameter sets it to a Byte() and ToBytes copies it into a
    ''' byte buffer. ToBytes needs it set, or reading Length throws and the method returns Nothing.
    ''' </summary>
    Public Property ParameterValue As Array

    Public Function ToBytes() As Byte()
        Try
            With Me
                ' Five header bytes (4 for the ID, 1 for the length) plus the value, so a 2-byte
                ' value gives a 7-byte result.
                Dim result(5 + .ParameterValue.Length - 1) As Byte

                Dim offset As Integer = 0
                Dim tmp() As Byte = ConvertInt32ToArray(.ParameterID)
                Array.Copy(tmp, 0, result, offset, tmp.Length)
                ' The ID is taken to fill exactly four bytes, so the length byte always sits at
                ' offset 4 and the value starts at offset 5.
                offset += 4

                result(offset) = .ParameterLength
                offset += 1

                Array.Copy(.ParameterValue, 0, result, offset, .ParameterLength)

                Return result
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ConvertTerminalParameterToArray")
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Reads one entry starting at i and, on success, leaves i on the first byte after it: with i =
    ''' 10 and a length byte of 2, i ends at 17. Returns False (Nothing as a Boolean) when fewer
    ''' than 5 bytes remain or the copy fails, and i may already have moved past the header by then.
    ''' </summary>
    Public Function GetTerminalParameter(ByVal body() As Byte, ByRef i As Integer) As Boolean
        Try
            ' Only the ID and length bytes are checked here. A value that runs past the end of the
            ' body makes Array.Copy throw, and the Catch reports it.
            If body.Length < i + 4 + 1 Then Return Nothing

            Dim tmpID As Integer = GetDWordFromByte(body, i)
            i += 4

            Dim tmpLength As Byte = body(i)
            i += 1

            ' A length byte of 0 gives tmpValue(-1), which is an empty array, so zero-length
            ' values are accepted.
            Dim tmpValue(tmpLength - 1) As Byte
            Array.Copy(body, i, tmpValue, 0, tmpValue.Length)
            i += tmpLength

            With Me
                ' The properties are set only after the whole entry has been read, so a failed
                ' read leaves the earlier ID and value unchanged.
                .ParameterID = tmpID
                .ParameterValue = tmpValue
            End With

            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalParameter:" & BitConverter.ToString(body) & "--" & i)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' 根据参数ID返回字符串
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="tmp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIDStr(ByVal id As EnumGBTerminalParameterID, ByVal tmp() As Byte, ByVal oriData() As Byte) As String
        ' Returns the enum name of id (or its number if the value is undefined), a comma, then tmp
        ' decoded according to id. Most cases read a 4-byte DWORD from the start of tmp, so a
        ' shorter tmp throws and the method returns an empty string. oriData is used only in the
        ' log message.
        Try
            Dim result As String = String.Empty

            Select Case id
                Case EnumGBTerminalParameterID.SMS消息应答超时时间, EnumGBTerminalParameterID.TCP消息应答超时时间, EnumGBTerminalParameterID.UDP消息应答超时时间, _
                     EnumGBTerminalParameterID.超速持续时间, EnumGBTerminalParameterID.当天累计驾驶时间门限, EnumGBTerminalParameterID.当月最长通话时间, EnumGBTerminalParameterID.驾驶员未登录汇报时间间隔, _
                     EnumGBTerminalParameterID.紧急报警时汇报时间间隔, EnumGBTerminalParameterID.连续驾驶时间门限, _
                     EnumGBTerminalParameterID.每次最长通话时间, EnumGBTerminalParameterID.缺省时间汇报间隔, EnumGBTerminalParameterID.心跳发送间隔, _
                     EnumGBTerminalParameterID.休眠时汇报时间间隔, EnumGBTerminalParameterID.最长停车时间, EnumGBTerminalParameterID.最小休息时间
                    ' Time parameters print as a DWORD count of seconds.
                    result = GetDWordFromByte(tmp, 0) & "秒"
                Case EnumGBTerminalParameterID.SMS消息重传次数, EnumGBTerminalParameterID.TCP消息重传次数, _
                    EnumGBTerminalParameterID.UDP消息重传次数
                    result = GetDWordFromByte(tmp, 0) & "次"
                Case EnumGBTerminalParameterID.饱和度, EnumGBTerminalParameterID.对比度, EnumGBTerminalParameterID.亮度, _
                    EnumGBTerminalParameterID.色度, EnumGBTerminalParameterID.图像视频质量
                    result = GetDWordFromByte(tmp, 0) & " "
                Case EnumGBTerminalParameterID.报警发送文本SMS开关, EnumGBTerminalParameterID.报警拍摄开关, _
                         EnumGBTerminalParameterID.报警拍摄存储标志, _
                         EnumGBTerminalParameterID.报警屏蔽字, EnumGBTerminalParameterID.关键标志
                    ' Flag and mask parameters print every byte of tmp as hex, so bytes 00 00 01
                    ' 02 give "0x00000102 ".
                    result = String.Format("0x{0} ", BitConverter.ToString(tmp).Replace("-", ""))
                Case EnumGBTerminalParameterID.车辆里程表读数
                    ' The odometer DWORD counts tenths of a kilometre, so 1234 becomes "123.4KM".
                    result = GetDWordFromByte(tmp, 0) / 10 & "KM"
                Case EnumGBTerminalParameterID.最高速度
                    result = GetDWordFromByte(tmp, 0) & "KM"
                Case EnumGBTerminalParameterID.缺省距离汇报间隔, EnumGBTerminalParameterID.驾驶员未登录汇报距离间隔, _
                    EnumGBTerminalParameterID.紧急报警时汇报距离间隔, EnumGBTerminalParameterID.休眠时汇报距离间隔
                    result = GetDWordFromByte(tmp, 0) & "m"
                Case EnumGBTerminalParameterID.电子围栏半径
                    ' Only this radius and the province and city IDs read a 2-byte WORD instead of
                    ' a DWORD.
                    result = GetWordFromByte(tmp, 0) & "m"
                Case EnumGBTerminalParameterID.服务器TCP端口, EnumGBTerminalParameterID.服务器UDP端口
                    result = GetDWordFromByte(tmp, 0)
                Case EnumGBTerminalParameterID.车辆所在的省域ID, _
                    EnumGBTerminalParameterID.车辆所在的市域ID
                    result = GetWordFromByte(tmp, 0)
                Case EnumGBTerminalParameterID.车辆颜色
                    Dim t As EnumCarColor = tmp(0)
                    ' Only the first byte is used. Enum.GetName returns Nothing for an undefined
                    ' colour, which leaves the text after the comma empty.
                    result = [Enum].GetName(GetType(EnumCarColor), t)
                Case EnumGBTerminalParameterID.主服务器APN, _
                    EnumGBTerminalParameterID.主服务器地址, _
                    EnumGBTerminalParameterID.主服务器无线通信拨号密码, _
                    EnumGBTerminalParameterID.主服务器无线通信拨号用户名, _
                    EnumGBTerminalParameterID.备份服务器APN, _
                    EnumGBTerminalParameterID.备份服务器地址, _
                    EnumGBTerminalParameterID.备份服务器无线通信拨号密码, _
                    EnumGBTerminalParameterID.备份服务器无线通信拨号用户名, _
                    EnumGBTerminalParameterID.复位电话号码, _
                    EnumGBTerminalParameterID.监管平台特权短信号码, _
                    EnumGBTerminalParameterID.监控平台电话号码, _
                    EnumGBTerminalParameterID.监听电话号码, _
                    EnumGBTerminalParameterID.接收终端SMS文本报警号码, _
                    EnumGBTerminalParameterID.恢复出厂设置电话号码
                    result = ModulePacket.GetStringFromByteArray(tmp)
                Case EnumGBTerminalParameterID.机动车号牌, EnumGBTerminalParameterID.监控平台SMS电话号码
                    result = ModulePacket.GetStringFromByteArray(tmp)
                Case EnumGBTerminalParameterID.位置汇报策略
                    Dim t As EnumGBPositonUpType = GetDWordFromByte(tmp, 0)
                    result = [Enum].GetName(GetType(EnumGBPositonUpType), t)
                Case EnumGBTerminalParameterID.位置汇报方案
                    Dim t As EnumGBPositonUpType2 = GetDWordFromByte(tmp, 0)
                    result = [Enum].GetName(GetType(EnumGBPositonUpType2), t)
                Case EnumGBTerminalParameterID.终端电话接听策略
                    Dim t As EnumGBTerminalPhoneAction = GetDWordFromByte(tmp, 0)
                    result = [Enum].GetName(GetType(EnumGBTerminalPhoneAction), t)
                Case EnumGBTerminalParameterID.拐点补传角度
                    result = GetDWordFromByte(tmp, 0) & "度"

                Case EnumGBTerminalParameterID.设置震动报警阀值
                    Dim offset As Integer = 0
                    ' Six 2-byte readings in a row: three alert values, then three alarm values,
                    ' each for X, Y and Z. tmp therefore needs at least 12 bytes.
                    Dim Xjx As Integer = GetAccNum(tmp, offset)
                    offset += 2
                    Dim Xjy As Integer = GetAccNum(tmp, offset)
                    offset += 2
                    Dim Xjz As Integer = GetAccNum(tmp, offset)
                    offset += 2
                    Dim Xbx As Integer = GetAccNum(tmp, offset)
                    offset += 2
                    Dim Xby As Integer = GetAccNum(tmp, offset)
                    offset += 2
                    Dim Xbz As Integer = GetAccNum(tmp, offset)

                    result = String.Format("警戒值 X轴:{0} Y轴:{1} Z轴:{2} 报警值 X轴:{3} Y轴:{4} Z轴:{5} ", Xjx, Xjy, Xjz, Xbx, Xby, Xbz)

                Case EnumGBTerminalParameterID.设置外加热设备参数
                    Dim offset As Integer = 0
                    Dim Switch As Byte = tmp(offset)
                    offset += 1
                    Dim Ok As Byte = tmp(offset)
                    offset += 1
                    ' The switch and duration bytes are shown as they are, while the two limits at
                    ' bytes 2 and 3 go through GetTempNum to become signed values.
                    Dim Max As SByte = GetTempNum(tmp(offset))
                    offset += 1
                    Dim Min As SByte = GetTempNum(tmp(offset))

                    result = String.Format("外设开关状态:{0} 加热时长:{1} 温度上限:{2} 温度下限:{3}", Switch, Ok, Max, Min)
                Case Else
                    ' An unknown ID shows a DWORD only when at least 4 bytes are present;
                    ' otherwise the result is just the name and a comma.
                    If tmp.Length >= 4 Then result = GetDWordFromByte(tmp, 0)
            End Select


            Return id.ToString & "," & result
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "terminalPara_Tostring" & BitConverter.ToString(oriData))
        End Try

        Return String.Empty
    End Function

    Private Function GetAccNum(ByVal extBody() As Byte, ByVal i As Integer) As Integer
        ' Decodes a sign-magnitude value from a 2-byte field, where bits 0 to 10 hold the
        ' magnitude and bit 11 holds the sign. For 0x0805, a = 5 and b = 1, giving -5, while
        ' 0x0005 gives 5. Bits above 11 are ignored.
        Dim Xjx As Integer = ModulePacket.GetShortFromByteArray(extBody, i)
        Dim a As Integer = Xjx And &H7FF
        ' In VB, shift binds tighter than And, so this isolates bit 11 alone.
        Dim b As Byte = Xjx >> 11 And &H1
        Return a * IIf(b = 0, 1, -1)
    End Function

    Public Overrides Function ToString() As String
        Return String.Empty
    End Function
End Class
End Namespace
