Namespace GBPlatform
    Public Class ClassGBTerminalControl
        Public Enum 连接控制Enum As Byte
            切换到指定监管平台服务器 = 0
            切换回原缺省监控平台服务器 = 1
        End Enum

        Public Property 连接控制 As 连接控制Enum
        Public Property 监控平台鉴权码 As String
        Public Property URL地址 As String
        Public Property 拨号点名称 As String
        Public Property 拨号用户名 As String
        Public Property 拨号密码 As String
        Public Property 地址 As String
        Public Property TCP端口 As UShort
        Public Property UDP端口 As UShort
        Public Property 制造商ID As String
        Public Property 硬件版本 As String
        Public Property 固件版本 As String
        Public Property 连接到指定服务器时限 As UShort
        Public Property 连接到指定服务器结束时间 As Long
        Public Property FtpUserName As String
        Public Property FtpPass As String

        ''' <summary>
        ''' Returns the command byte followed by the bytes of a semicolon-joined parameter string
        ''' from ConvertStringToArray. Commands other than the two handled below get no parameter
        ''' fields. Returns Nothing after a logged failure.
        ''' </summary>
        Public Function ToBytes(ByVal cmd As EnumGBTerminalControlCmd) As Byte()
            Try
                Dim parameters As String = ""
                Select Case cmd
                    Case EnumGBTerminalControlCmd.无线升级
                        ' Joins eleven fields in fixed positions. String.Join writes a Nothing
                        ' element as an empty slot, so the field order stays stable.
                        parameters = String.Join(";", URL地址, 拨号点名称, 拨号用户名, 拨号密码, 地址, TCP端口, UDP端口, 制造商ID, 硬件版本, 固件版本, 连接到指定服务器时限)
                    Case EnumGBTerminalControlCmd.控制终端连接指定服务器
                        ' Switching back sends only the control byte as text, "1". Switching to a
                        ' named server sends nine fields, starting with "0".
                        If 连接控制 = 连接控制Enum.切换回原缺省监控平台服务器 Then
                            parameters = CByte(连接控制).ToString
                        Else
                            parameters = String.Join(";", CByte(连接控制), 监控平台鉴权码, 拨号点名称, 拨号用户名, 拨号密码, 地址, TCP端口, UDP端口, 连接到指定服务器时限)
                        End If
                End Select
                Dim p() As Byte = ConvertStringToArray(parameters)
                ' Dim b(p.Length) allocates p.Length + 1 bytes, which leaves index 0 free for the
                ' command code.
                Dim b(p.Length) As Byte
                b(0) = cmd
                Array.Copy(p, 0, b, 1, p.Length)
                Return b
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBTerminalControl_ToBytes")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
