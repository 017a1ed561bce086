' Transfers single files to and from an FTP server with FtpWebRequest, and logs failures through
' My.Application.Log instead of throwing them. An upload reads the whole local file into memory
' and sends it in one write. A download first asks the server for the file's modification time
' through GetLastDate. It skips the transfer when that time equals the one recorded by the last
' completed download in this instance, so repeated calls fetch only changed files. While a
' download runs, the OnProcess event reports progress percentages.
Imports System.IO
Imports System
Imports System.Net
Imports System.Text.RegularExpressions
Public Class ClassFtpToServer
    ''' <summary>
    ''' Holds the modification time of the last file that DownloadFile wrote completely. It starts
    ''' as DateTime.MinValue and is one value for every URI downloaded through this instance.
    ''' </summary>
    Private lastDownDate As DateTime = New DateTime

#Region "上传文件方法"
    ''' <summary>
    ''' 上传文件方法
    ''' </summary>
    ''' <param name="ftpServer">目标服务器HOST+端口+文件路径+文件名：FTP://127.0.0.1:2121/HelloWorld.rar</param>
    ''' <param name="userName">FTP访问的用户名：uploadtest</param>
    ''' <param name="pass">FTP访问的密码：uploadtest</param>
    ''' <param name="ftpFile">被传送文件的路径：D:\Temp\HelloWorld.rar</param>
    ''' <returns>成功返回true，失败返回false</returns>
    Public Function FtpUploadFile(ByVal ftpServer As String, ByVal userName As String, ByVal pass As String,
                                        ByVal ftpFile As String, ByRef statusCode As FtpStatusCode) As Boolean
        Try
            Dim ftpReq As FtpWebRequest = FtpWebRequest.Create(New Uri(ftpServer))
            ftpReq.Method = WebRequestMethods.Ftp.UploadFile
            ftpReq.Credentials = New NetworkCredential(userName, pass)

            ' Holding the whole file in memory lets ContentLength be set exactly before the
            ' request stream is opened.
            Dim file() As Byte = System.IO.File.ReadAllBytes(ftpFile)

            ftpReq.ContentLength = file.Length
            Using requestStream = ftpReq.GetRequestStream
                requestStream.Write(file, 0, file.Length)
            End Using
            Using response As FtpWebResponse = ftpReq.GetResponse
                My.Application.Log.WriteEntry(response.StatusDescription & "  " & response.StatusCode)
                ' ClosingData (226) is the only reply counted as success, and any other code is
                ' handed back through statusCode. If an exception is thrown, statusCode keeps the
                ' caller's value.
                If response.StatusCode = FtpStatusCode.ClosingData Then
                    Return True
                Else
                    statusCode = response.StatusCode
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ftp")
        End Try
        Return False
    End Function
#End Region

#Region "下载文件方法"
    ''' <summary>
    ''' 下载文件方法
    ''' </summary>
    ''' <param name="ftpFileUri">FTP文件全路径含文件名：ftp://127.0.0.1:2121/HelloWorld.rar</param>
    ''' <param name="userName">FTP访问的用户名：uploadtest</param>
    ''' <param name="pass">FTP访问的密码：uploadtest</param>
    ''' <param name="saveTo">本地保存路径：D:\Temp\HelloWorld.rar</param>
    ''' <returns>成功返回true，失败返回false</returns>
    Public Function DownloadFile(ByVal ftpFileUri As String, ByVal userName As String, ByVal pass As String,
                                        ByVal saveTo As String, ByRef statusCode As FtpStatusCode) As Boolean
        Try
            ' Get the object used to communicate with the server.
            Dim reqFTP As FtpWebRequest
            ' When the MDTM request fails, GetLastDate returns Nothing, which is
            ' DateTime.MinValue, and that is treated as failure here.
            Dim lastModify As DateTime = GetLastDate(ftpFileUri, userName, pass)
            If lastModify = DateTime.MinValue Then
                Return False
            End If
            ' If the timestamp matches the last completed download, the local copy counts as
            ' current and True is returned without touching saveTo.
            If lastDownDate = lastModify Then
                Return True
            End If
            reqFTP = FtpWebRequest.Create(New Uri(ftpFileUri))
            With reqFTP
                .Method = WebRequestMethods.Ftp.DownloadFile
                .UseBinary = True
                .Credentials = New NetworkCredential(userName, pass)
            End With
            Using response As FtpWebResponse = reqFTP.GetResponse()
                Dim stream As Stream = response.GetResponseStream()
                ' The expected size comes from the first "(" followed by digits in the reply text.
                ' For example, "150 Opening BINARY mode data connection (12345 bytes)" matches
                ' "(12345", which gives 12345 once the parenthesis is removed. With no match, size
                ' stays 0 and no progress is reported.
                Dim Reg As Regex = New Regex("\(\d*")
                Dim match As Match = Reg.Match(response.StatusDescription)

                Dim size As Integer = 0
                If match.Success Then
                    Dim strsize As String = match.Result("${0}")
                    strsize = strsize.Remove(0, 1)
                    size = strsize
                End If
                Dim fs As FileStream = New FileStream(saveTo, FileMode.Create)
                Try
                    Dim buffer(2047) As Byte
                    Dim readCount As Integer
                    readCount = stream.Read(buffer, 0, buffer.Length)
                    Do While readCount > 0
                        If size > 0 Then
                            ' Computes the percentage of bytes written before this chunk, rounded
                            ' to an Integer. With size 10000 and 2048 bytes written, 20.48 becomes
                            ' 20, a multiple of 5, so OnProcess is raised. The same value can be
                            ' raised for several chunks in a row.
                            Dim p As Integer = fs.Length / size * 100
                            If p Mod 5 = 0 Then
                                RaiseEvent OnProcess(p)
                            End If
                        End If
                        fs.Write(buffer, 0, readCount)
                        readCount = stream.Read(buffer, 0, buffer.Length)
                    Loop
                    fs.Flush()
                    fs.Close()
                    ' Recorded only now, so a failed download is tried again on a repeat call.
                    lastDownDate = lastModify
                    Return True
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "DownloadFile1")
                Finally
                    fs.Dispose()
                End Try
                Return False
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DownloadFile")
        End Try
        Return False
    End Function

#End Region

#Region "获取文件下载页面"
    ''' <summary>
    ''' Sends the raw MDTM command and returns the modification time the server reports for the file
    ''' at ftpServer. On any exception it logs the error and returns DateTime.MinValue.
    ''' </summary>
    Public Function GetLastDate(ByVal ftpServer As String, ByVal userName As String, ByVal pass As String) As Date
        Try
            ' Get the object used to communicate with the server.
            Dim reqFTP As FtpWebRequest
            reqFTP = FtpWebRequest.Create(New Uri(ftpServer))
            With reqFTP
                .Method = "MDTM"
                .UseBinary = True
                .Credentials = New NetworkCredential(userName, pass)
            End With

            Using response As FtpWebResponse = reqFTP.GetResponse()
                Return response.LastModified
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastDate")
        End Try
        Return Nothing
    End Function
#End Region

#Region "定义事件"
    ''' <summary>
    ''' Raised from DownloadFile on the calling thread, with a percentage that is a multiple of 5.
    ''' </summary>
    Public Event OnProcess(ByVal p As Integer)
#End Region

End Class
