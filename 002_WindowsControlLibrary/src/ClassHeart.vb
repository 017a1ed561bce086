''' <summary>
''' 用于维持连接的心跳包,格式如下:
''' 命令名称, 连接类型, 名称;
''' </summary>
''' <remarks></remarks>
Public Class ClassHeart
    Implements IDisposable

    ''' <summary>
    ''' Starts as "cmdhrt", the first field of the packet. FromStr can overwrite it with whatever
    ''' the first field says.
    ''' </summary>
    Private cmdName As String = "cmdhrt"
    Public Property Name As String
    Public Property ConnectType As EnumConnectType

    ''' <summary>
    ''' 得到连续的字节数组
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToBytes() As Byte()
        ' Encoding.Default is the system code page, so a receiver must decode with the same code
        ' page for any non-ASCII Name to survive.
        Return System.Text.Encoding.Default.GetBytes(Me.ToString)
    End Function
    ''' <summary>
    ''' 用于保存作为心跳包的字符串
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' The enum joins as its numeric value. For example, Name "A" with ConnectType value 2
        ' gives "cmdhrt,2,A;".
        Return cmdName & "," & ConnectType & "," & Name & ";"
    End Function
    ''' <summary>
    ''' 分析设置心跳包
    ''' </summary>
    ''' <param name="myStr"></param>
    ''' <remarks></remarks>
    Public Function FromStr(ByVal myStr() As String) As Boolean
        Try
            ' The caller supplies fields that are already split. Extra fields are ignored.
            If myStr.Length < 3 Then
                Return False
            End If
            Me.cmdName = myStr(0)
            ' If the text is not numeric, the conversion throws and the method returns False, but
            ' cmdName has already been replaced.
            Me.ConnectType = myStr(1)
            Me.Name = myStr(2)
            Return True
        Catch ex As Exception
        End Try
        Return False

    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' 要检测冗余调用

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                With Me
                    .cmdName = Nothing
                    .ConnectType = EnumConnectType.网关
                    .Name = Nothing
                End With
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' 请不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
