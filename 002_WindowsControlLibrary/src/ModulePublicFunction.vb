' Shared helpers for a vehicle-tracking system, kept in a module without fields, so each routine
' works only on its arguments. They build command strings, write GPS rows through a stored
' procedure, import vehicle registrations from text, save and reload binary-serialized
' collections, split time ranges to match date-suffixed table names, thin tracks and fill address
' fields from coordinates. Voice goes WAV → BatchEncodeWav2AMBE → BatchAMBECompact and back
' through BatchDecodeAMBE2Wav, which re-expands frames with EnscapeAMBEPacket; both directions
' call interface_initial first. Many builders reuse ClassSendMsg fields to carry text and codes,
' and most routines log exceptions and return Nothing, empty or False.
Imports System.Text
Imports ClassLibraryGB
Imports WindowsControlLibrary.Gps
Imports EasyOrder.SMSSender
Imports System.Web
Imports System.IO
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports WindowsControlLibrary.ZenriRen
Imports WindowsControlLibrary.Mapx

Public Module ModulePublicFunction

   ''' <summary>
   ''' Native entry points in Interface.dll; the empty bodies are never run, because DllImport sends
   ''' each call to the native function. interface_initial is called at the start of each batch
   ''' encode and decode routine below, before any encoder or decoder call.
   ''' </summary>
   <Runtime.InteropServices.DllImport("Interface.dll", SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Auto, CallingConvention:=Runtime.InteropServices.CallingConvention.StdCall)> _
 Public Sub interface_initial()
   End Sub
   ''' <summary>
   ''' Callers pass a 320-byte PCM frame first and a 48-byte buffer second, then read the encoded
   ''' frame from the second array after the call.
   ''' </summary>
   <Runtime.InteropServices.DllImport("Interface.dll", SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Auto, CallingConvention:=Runtime.InteropServices.CallingConvention.StdCall)> _
 Public Sub interface_encoder(ByVal pcmData() As Byte, ByVal ambeData() As Byte)
   End Sub
   ''' <summary>
   ''' Mirror of interface_encoder: callers pass a 48-byte frame first and read 320 bytes of PCM
   ''' from the second array afterwards.
   ''' </summary>
   <Runtime.InteropServices.DllImport("Interface.dll", SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Auto, CallingConvention:=Runtime.InteropServices.CallingConvention.StdCall)> _
 Public Sub interface_decoder(ByVal ambeData() As Byte, ByVal pcmData() As Byte)
   End Sub

#Region "获取mac地址"
   ''' <summary>
   ''' 获取Mac地址
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetMacAddress() As String
      Dim strMac As String = ""
      Dim mc As System.Management.ManagementClass
      '获取网卡硬件地址
      mc = New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
      Dim moc As System.Management.ManagementObjectCollection = mc.GetInstances()
      ' The loop does not stop at the first match, so with several IP-enabled adapters the MAC of
      ' the last one enumerated is returned; with none the result stays an empty string.
      For Each mo As System.Management.ManagementObject In moc
         If mo("IPEnabled") = True Then
            strMac = mo("MacAddress").ToString()
         End If
      Next
      Return strMac
   End Function

#End Region

   ''' <summary>
   ''' Decodes the image bytes, writes appendText in the given colour near the top-left corner and
   ''' returns the result re-encoded; on any failure, such as bytes that are not an image, the
   ''' exception is logged and Nothing is returned. fontSize defaults to 10 points.
   ''' </summary>
   Public Function AddTextToImage(ByVal imgbuf() As Byte, ByVal appendText As String, ByVal color As Color, Optional ByVal fontSize As Integer = 10) As Byte()
      Try
         Using img As New MemoryStream(imgbuf)
            Dim image As Image = Drawing.Image.FromStream(img)
            Using g As Graphics = Graphics.FromImage(image)
               ' Draws the image onto its own surface at full size before the text, so the text is
               ' the only visible change.
               g.DrawImage(image, 0, 0, image.Width, image.Height)
               ' The font family is fixed; only the size can be chosen by the caller.
               Using font As New Font("宋体", fontSize)
                  Using brush As Brush = New SolidBrush(color)
                     g.DrawString(appendText, font, brush, 1, 1)
                  End Using
               End Using
            End Using
            Using m As New MemoryStream()
               ' The output is always JPEG whatever format came in, so transparency and lossless
               ' quality of other input formats are not carried over.
               image.Save(m, Imaging.ImageFormat.Jpeg)
               Return m.ToArray()
            End Using
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddTextToImage")
      End Try
      Return Nothing
   End Function
#Region "用户指令"
   ''' <summary>
   ''' Handles one text command received over itcp and replies on the same connection; recArr holds
   ''' the split command, so recArr(1), when present, is its argument. Unknown commands are ignored,
   ''' and any exception is swallowed without a reply or a log entry.
   ''' </summary>
   Public Sub GetControlCmd(ByVal cmdStr As String, ByVal itcp As TITCP, ByVal tm As ClassTerminalLoginInfoManager, ByVal viManager As ClassVehicleInfoManager, ByVal recArr() As String, ByVal tidTrackManager As ClassTrackTidManager, ByVal serviceName As String)
      Try
         Select Case cmdStr
            Case "cmdgetlist"
               Dim sb As New StringBuilder
               sb.Append("在线终端数：" & tm.GetTerminalCount() & "个")
               Dim lt As List(Of ClassTerminalLoginInfo) = tm.GetTerminalList()
               ' Sorts by terminalID with String.CompareTo, so IDs order as text: "10" comes
               ' before "9". The reply is the online count followed by each ID and a space.
               lt.Sort(Function(t1 As ClassTerminalLoginInfo, t2 As ClassTerminalLoginInfo) (t1.terminalID.CompareTo(t2.terminalID)))
               For Each tli As ClassTerminalLoginInfo In lt
                  ' Null entries in the list are skipped rather than failing the whole reply.
                  If Not tli Is Nothing Then
                     sb.Append(tli.terminalID & " ")
                  End If
               Next
               itcp.Send(sb.ToString)
               sb = Nothing
            Case "cmdgetonly"
               If recArr.Length >= 2 Then
                  ' IsContainsTerminal gives the login record or Nothing, and the record's
                  ' ToString text is sent back as it is.
                  Dim tli As ClassTerminalLoginInfo = tm.IsContainsTerminal(recArr(1))
                  If Not tli Is Nothing Then
                     itcp.Send(tli.ToString)
                  Else
                     itcp.Send("没有找到...")
                  End If
               Else
                  itcp.Send("请输入终端号...")
               End If
            Case "cmdgetmemo"
               If Not viManager Is Nothing Then
                  ' accMem is always sent as 0 and only the vehicle count comes from viManager;
                  ' when viManager is Nothing no reply is sent at all.
                  itcp.Send(String.Format("accMem:{0},vehicleInfoCount:{1}", 0, viManager.GetVehicleInfoCount, tm.GetTerminalCount))
               End If
            Case "cmdsetstop"
               ' The acknowledgement is sent before StopService is called, so the client gets a
               ' reply even though the service then stops.
               itcp.Send("收到退出命令...")
               StopService("命令退出...", serviceName)
            Case "cmdtrack"
               If recArr.Length >= 2 Then
                  ' Hands the connection to tidTrackManager for the terminal named in recArr(1); a
                  ' cmdtrack without an argument does nothing.
                  tidTrackManager.SetTrack(recArr(1), itcp)
               End If
         End Select
      Catch ex As Exception

      End Try
   End Sub
   ''' <summary>
   ''' Asks the Windows service named serviceName to stop and logs s; ServiceController.Stop only
   ''' sends the request and does not wait for the stopped state. Failures, such as an unknown
   ''' service name or missing rights, are logged with the exception message instead.
   ''' </summary>
   Public Sub StopService(ByVal s As String, ByVal serviceName As String)
      Try
         Using sc As New System.ServiceProcess.ServiceController(serviceName)
            sc.Stop()
         End Using
         My.Application.Log.WriteEntry(s)
      Catch ex As Exception
         My.Application.Log.WriteEntry(ex.Message & "StopService")
      End Try
   End Sub
#End Region

#Region "插入历史gps数据"
   ''' <summary>
   ''' Collapses doubled commas and removes one leading and one trailing comma, e.g. ",a,,b,"
   ''' becomes ",a,b," and then "a,b". An empty string comes back unchanged.
   ''' </summary>
   Public Function FormatStringSplitByComma(ByVal s As String) As String
      s = s.Replace(",,", ",")
      If s.EndsWith(",") Then
         s = Microsoft.VisualBasic.Left(s, s.Length - 1)
      End If
      If s.StartsWith(",") Then
         s = Microsoft.VisualBasic.Right(s, s.Length - 1)
      End If
      Return s
   End Function
   Public Sub InsertPlanetData(ByVal myVsn As Integer, ByVal sm As ClassSendMsg, ByVal myconn As SqlClient.SqlConnection)
      Try
         Using comm As New SqlClient.SqlCommand
            Dim bg, bt As Single
            ' bt takes the longitude and bg the latitude; the correction works on these local
            ' copies, so the values in sm stay as received for the raw parameters.
            bt = sm.MyRecLongtitude
            bg = sm.MyRecLatitude
            Mapx.ModuleMapx.CorrectLngLat(EnumIsGoogleMap.cGCJ02, bt, bg)
            comm.Connection = myconn
            With comm
               .CommandType = CommandType.StoredProcedure
               .CommandText = "writePlanetData"
               .Parameters.AddWithValue("@VehicleSN", myVsn)
               ' @SystemTime is this machine's clock at insert time, while @PlanetTime carries the
               ' time reported in the record itself.
               .Parameters.AddWithValue("@SystemTime", Now)
               .Parameters.AddWithValue("@IsNavigation", sm.IsValideGpsInfo)
               .Parameters.AddWithValue("@PlanetTime", sm.MyRecDate)
               .Parameters.AddWithValue("@Longitude", sm.MyRecLongtitude)
               .Parameters.AddWithValue("@Latitude", sm.MyRecLatitude)
               .Parameters.AddWithValue("@Speed", sm.MyRecSpeed)
               .Parameters.AddWithValue("@Direction", sm.MyRecAngel)
               ' Area, speed, alarm and power-event flags are written as fixed False values with
               ' an empty area name; this routine never takes them from sm.
               .Parameters.AddWithValue("@EnterArea", False)
               .Parameters.AddWithValue("@LeaveArea", False)
               .Parameters.AddWithValue("@AreaName", "")
               .Parameters.AddWithValue("@oil", sm.Oil)
               .Parameters.AddWithValue("@BigLongitude", bt)
               .Parameters.AddWithValue("@mile", sm.Distance)
               .Parameters.AddWithValue("@BigLatitude", bg)
               .Parameters.AddWithValue("@AreaOverSpeed", False)
               .Parameters.AddWithValue("@OverSpeed", False)
               .Parameters.AddWithValue("@Alert", False)
               .Parameters.AddWithValue("@CutElectricity", False)
               .Parameters.AddWithValue("@LowerVoltage", False)
               .Parameters.AddWithValue("@ConnectedElectricity", False)
               .Parameters.AddWithValue("@LoadedOn", sm.IsLoadOn)
               .Parameters.AddWithValue("@PowerOn", sm.IsPowerOn)
               .Parameters.AddWithValue("@temp", sm.temp)
               ' Altitude is narrowed to Short; a value outside -32768 to 32767 throws
               ' OverflowException, which the general handler logs, and no row is written.
               .Parameters.AddWithValue("@altitude", CShort(sm.altitude))
               .Parameters.AddWithValue("@voltage", sm.voltage)
               .ExecuteNonQuery()
            End With
         End Using
      Catch ex As SqlClient.SqlException
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertPlanetData1" & String.Format("IsValideGpsInfo{0}, sm.IsLoadOn{1}, sm.IsPowerOn{2},sm{3}", sm.IsValideGpsInfo, sm.IsLoadOn, sm.IsPowerOn, sm.ToString))
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertPlanetData")
      End Try
   End Sub
   ''' <summary>
   ''' Decodes a sign-and-magnitude byte: bit 7 is the sign and bits 0–6 the size, so &amp;H85 gives
   ''' -5 and &amp;H05 gives 5. Both &amp;H00 and &amp;H80 give 0.
   ''' </summary>
   Public Function GetTempNum(ByVal b As Byte) As SByte
      Dim r As SByte = 0
      If (b >> 7) = 1 Then
         r = CSByte(-(b And &H7F))
      Else
         r = CSByte(b)
      End If
      Return r
   End Function
   ''' <summary>
   ''' Inverse of the Byte overload: the magnitude goes into bits 0–6 and bit 7 is set for
   ''' negatives, so -5 gives &amp;H85. A magnitude above 127 gives 0 rather than wrapping. VB picks
   ''' this overload for Integer arguments and the other one for Byte arguments.
   ''' </summary>
   Public Function GetTempNum(ByVal b As Integer) As Byte
      If Math.Abs(b) > 127 Then
         Return 0
      Else
         Dim r As Byte = Math.Abs(b)
         If b < 0 Then
            r = r Or &H80
         End If
         Return r
      End If
   End Function
#End Region
#Region "获取注册信息列表"
   ''' <summary>
   ''' Parses one comma-separated registration line with columns in this fixed order: vehicle
   ''' number, SIM number, car colour, owner, owner mobile, vehicle type, fullCostOil, emptyCostOil,
   ''' query password, TId (only with isContainsTid), group name. Blank columns get defaults. An
   ''' empty line or a first column under six characters after trimming gives Nothing; too few
   ''' columns throws IndexOutOfRangeException, which is logged and also gives Nothing.
   ''' </summary>
   Private Function GetVehicleRegInfoFromTxtLine(ByVal vs As String, ByVal isContainsTid As Boolean) As ClassVehicleInfo
      Try
         Dim tmp() As String
         If vs.Length > 0 Then
            tmp = vs.Split(","c)
            If tmp.Length > 0 Then
               ' The length of the first column is the only content test on the line; every other
               ' column is taken as text.
               If Trim(tmp(0)).Length >= 6 Then
                  Dim vi As New ClassVehicleInfo
                  Dim i As Integer = 0
                  With vi
                     .VehicleNO = Trim(tmp(i))
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .SimNo = Trim(tmp(i))
                     Else
                        .SimNo = ""
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .CarColor = Trim(tmp(i))
                     Else
                        ' A blank colour becomes the name of EnumCarColor.黑色 as text, the same
                        ' form a filled column supplies.
                        .CarColor = [Enum].GetName(GetType(EnumCarColor), EnumCarColor.黑色)
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .Owner = Trim(tmp(i))
                     Else
                        .Owner = ""
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .OwnerMobileTelephone = Trim(tmp(i))
                     Else
                        .OwnerMobileTelephone = ""
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        Try
                           ' Enum.Parse matches EnumCarTypeCn member names (or a number)
                           ' case-sensitively; any unknown text falls back to 通用车 instead of
                           ' rejecting the line.
                           .VehicleType = [Enum].Parse(GetType(EnumCarTypeCn), Trim(tmp(i)))
                        Catch ex As Exception
                           .VehicleType = EnumCarTypeCn.通用车
                        End Try

                     Else
                        .VehicleType = EnumCarTypeCn.通用车
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .fullCostOil = Trim(tmp(i))
                     Else
                        ' Blank consumption columns default to 1 rather than 0.
                        .fullCostOil = [Decimal].One
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .emptyCostOil = Trim(tmp(i))
                     Else
                        .emptyCostOil = [Decimal].One
                     End If
                     i += 1
                     If Trim(tmp(i)).Length > 0 Then
                        .QueryPwd = Trim(tmp(i))
                     Else
                        ' A blank password column is replaced by a fixed default value.
                        .QueryPwd = "111111"
                     End If
                     ' With isContainsTid the TId column sits before the group name, moving the
                     ' group name from the tenth to the eleventh column; the file layout must
                     ' match the flag the caller passes.
                     If isContainsTid Then
                        i += 1
                        .TId = Trim(tmp(i))
                     End If
                     i += 1
                     .groupName = Trim(tmp(i))
                  End With
                  Return vi
               End If
            End If
         End If
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleRegInfoFromTxtLine")
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Reads every line of sr and parses it with GetVehicleRegInfoFromTxtLine. The first line is
   ''' always skipped as a header, and each rejected line is appended to unformatStr after a CR LF
   ''' so the caller can show what was not imported. Returns Nothing if reading throws; closing sr
   ''' is left to the caller.
   ''' </summary>
   Public Function GetVehicleRegInfoFromStreamReader(ByVal sr As StreamReader, ByRef unformatStr As String, ByVal isContainsTid As Boolean) As List(Of ClassVehicleInfo)
      Try
         Dim viList As New List(Of ClassVehicleInfo)
         Dim i As Integer = 0
         Do While Not sr.EndOfStream
            Dim tmp As String
            tmp = sr.ReadLine
            If i > 0 Then
               Dim vi As ClassVehicleInfo = GetVehicleRegInfoFromTxtLine(tmp, isContainsTid)
               If Not vi Is Nothing Then
                  viList.Add(vi)
               Else
                  ' unformatStr is only appended to, so any text it already held stays ahead of
                  ' the rejected lines.
                  unformatStr &= vbCrLf & tmp
               End If
            End If
            i += 1
         Loop
         Return viList
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleRegInfoFromStreamReader")
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Opens fileName as text and delegates to GetVehicleRegInfoFromStreamReader; the Using block
   ''' closes the reader even though the result is returned from inside it. A file that does not
   ''' exist, or one that cannot be opened, gives Nothing.
   ''' </summary>
   Public Function GetVehicleRegInfoFromTxtFile(ByVal fileName As String, ByRef unformatStr As String, ByVal isContainsTid As Boolean) As List(Of ClassVehicleInfo)
      Try
         With My.Computer.FileSystem
            If .FileExists(fileName) Then
               Dim viList As New List(Of ClassVehicleInfo)
               Using sr As StreamReader = .OpenTextFileReader(fileName)
                  Return GetVehicleRegInfoFromStreamReader(sr, unformatStr, isContainsTid)
               End Using
            End If
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleRegInfoFromTxtFile")
      End Try
      Return Nothing
   End Function
#End Region

#Region "中心邮件功能"
   ''' <summary>
   ''' Sends an HTML mail through smtpServer and smtpPort with explicit credentials in both modes;
   ''' isSsl only switches TLS on. Subject and body use GB2312, recipient strings without "@" are
   ''' skipped, and one attachment may be added. Returns True only when SmtpClient.Send completes;
   ''' failures while building or sending both give False after logging.
   ''' </summary>
   Public Function SendMail(ByVal smtpServer As String, ByVal smtpPort As Integer, ByVal smtpClientUserName As String, ByVal smtpClientPass As String, ByVal mailFrom As String, ByVal mailToList As List(Of String), ByVal mailSubject As String, ByVal mailBody As String, Optional ByVal attachFile As String = "", Optional ByVal displayAttachFileName As String = "", Optional ByVal isSsl As Boolean = False) As Boolean '创建MailMessage
      Try
         Dim smtp As New System.Net.Mail.SmtpClient(smtpServer, smtpPort)
         If isSsl Then
            smtp.EnableSsl = True
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New Net.NetworkCredential(smtpClientUserName, smtpClientPass)
         Else
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New Net.NetworkCredential(smtpClientUserName, smtpClientPass)
         End If
         Dim mail As New Net.Mail.MailMessage()
         mail.Subject = mailSubject ' 设置邮件主题
         ' GB2312 is requested by name; Encoding.GetEncoding throws if the platform cannot supply
         ' it, and the outer handler turns that into False.
         mail.SubjectEncoding = Encoding.GetEncoding("GB2312")
         mail.BodyEncoding = Encoding.GetEncoding("GB2312")
         mail.From = New Net.Mail.MailAddress(mailFrom) ' 设置邮件发送者，注意：这个地方的邮件发送者需要与上面登陆的发送者一致
         mail.Priority = Net.Mail.MailPriority.Normal
         mail.IsBodyHtml = True
         mail.Body = mailBody ' 设置邮件内容
         Dim tmpAddMail As String
         For Each tmpAddMail In mailToList
            ' A recipient is kept only when it is non-empty and contains "@"; text with an "@" but
            ' an invalid form still makes Add throw, ending in the outer handler with False.
            If tmpAddMail.Length > 0 And tmpAddMail.Contains("@") Then
               mail.[To].Add(tmpAddMail)
            End If
         Next
         ' An empty attachFile means no attachment. Without displayAttachFileName the text after
         ' the last backslash is used: for C:\a\b.txt LastIndexOf gives 4, ifindex is 5, and Mid
         ' from position 6 yields b.txt; a path without a backslash gives ifindex 0 and the whole
         ' string.
         If attachFile.Length > 0 Then
            Dim attach As Net.Mail.Attachment = New Net.Mail.Attachment(attachFile)
            If displayAttachFileName.Length = 0 Then
               Dim ifindex As Integer
               ifindex = attachFile.LastIndexOf("\") + 1
               If ifindex < 0 Then
                  displayAttachFileName = attachFile
               Else
                  displayAttachFileName = Mid(attachFile, ifindex + 1, attachFile.Length - ifindex)
               End If

            End If
            attach.Name = displayAttachFileName
            mail.Attachments.Add(attach) ' Create  a new attachment
         End If

         Try
            ' If filtering left no recipient, Send throws and this inner handler returns False.
            smtp.Send(mail)
            Return True
         Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendMail1: " & ex.Message & " stackTrace:" & ex.StackTrace)
            Return False
         Finally
            ' Disposing the message also disposes its attachments, releasing the attached file
            ' after success and failure alike.
            mail.Dispose()
         End Try
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendMail")
      End Try
      Return False
   End Function
#End Region

#Region "序列化及反序列化"
   ''' <summary>
   ''' Reads a file made of one or more BinaryFormatter-serialized Hashtables written back to back,
   ''' as SaveMemFileFromHashtable produces with FileMode.Append, and merges them into one table. On
   ''' duplicate keys the entry from the earliest segment wins. A file that does not exist, or
   ''' cannot be opened, gives Nothing; an empty file gives an empty table.
   ''' </summary>
   Public Function ReadMemFile2Hashtable(ByVal memFile As String) As Hashtable
      Try
         With My.Computer.FileSystem
            If .FileExists(memFile) Then
               Using fs As New FileStream(memFile, FileMode.Open)
                  Dim ht As New Hashtable
                  Dim tmp As Integer = 0
                  Do While fs.Position <> fs.Length
                     ' Each pass seeks to the offset where the previous Deserialize stopped, so
                     ' every segment is read from its own start.
                     fs.Seek(tmp, SeekOrigin.Begin)
                     Try
                        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                        Dim ht1 As Hashtable = bf.Deserialize(fs)
                        If Not ht1 Is Nothing Then
                           For Each kvp As DictionaryEntry In ht1
                              If Not ht.ContainsKey(kvp.Key) Then
                                 ht.Add(kvp.Key, kvp.Value)
                              End If
                           Next
                        End If
                     Catch ex As Exception
                        ' A segment that fails to deserialize is logged, and reading continues
                        ' from the stream position reached.
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2Hashtable111:" & memFile & ex.StackTrace)
                     End Try
                     ' Remembering the end position lets the next pass seek to the start of the
                     ' following segment.
                     tmp = fs.Position
                  Loop
                  Return ht
               End Using
            End If
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2Hashtable:" & memFile)
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Same segment-by-segment read as ReadMemFile2Hashtable, for files written by the non-generic
   ''' SaveMemFileFromQueue: the items of each stored queue are moved into one result queue, in file
   ''' order and then queue order. A file that does not exist gives Nothing.
   ''' </summary>
   Public Function ReadMemFile2Queue(ByVal memFile As String) As Queue
      Try
         With My.Computer.FileSystem
            If .FileExists(memFile) Then
               Using fs As New FileStream(memFile, FileMode.Open)
                  Dim queue As New Queue
                  Dim tmp As Integer = 0
                  Do While fs.Position <> fs.Length
                     fs.Seek(tmp, SeekOrigin.Begin)
                     Try
                        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                        Dim queue1 As Queue = bf.Deserialize(fs)
                        If Not queue1 Is Nothing Then
                           Do While queue1.Count > 0
                              queue.Enqueue(queue1.Dequeue)
                           Loop
                        End If
                     Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2Queue111:" & memFile)
                     End Try
                     tmp = fs.Position
                  Loop
                  Return queue
               End Using
            End If
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2Queue:" & memFile)
      End Try
      Return Nothing
   End Function


   ''' <summary>
   ''' Generic twin of ReadMemFile2Queue for queues of string key/value pairs; a segment of another
   ''' type fails the cast, is logged and contributes nothing.
   ''' </summary>
   Public Function ReadMemFile2QueueKeyValueString(ByVal memFile As String) As Queue(Of KeyValuePair(Of String, String))
      Try
         With My.Computer.FileSystem
            If .FileExists(memFile) Then
               Using fs As New FileStream(memFile, FileMode.Open)
                  Dim queue As New Queue(Of KeyValuePair(Of String, String))
                  Dim tmp As Integer = 0
                  Do While fs.Position <> fs.Length
                     fs.Seek(tmp, SeekOrigin.Begin)
                     Try
                        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                        Dim queue1 As Queue(Of KeyValuePair(Of String, String)) = bf.Deserialize(fs)
                        If Not queue1 Is Nothing Then
                           Do While queue1.Count > 0
                              queue.Enqueue(queue1.Dequeue)
                           Loop
                        End If
                     Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2QueueKeyValueString:" & memFile)
                     End Try
                     tmp = fs.Position
                  Loop
                  Return queue
               End Using
            End If
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadMemFile2QueueKeyValueString1:" & memFile)
      End Try
      Return Nothing
   End Function

   ''' <summary>
   ''' Serializes a copy of hs with BinaryFormatter into memFile and returns True on success, or
   ''' False after logging; src only labels the log entry. The default FileMode.Create replaces the
   ''' file, while FileMode.Append adds a segment that ReadMemFile2Hashtable later merges.
   ''' </summary>
   Public Function SaveMemFileFromHashtable(ByVal memFile As String, ByVal hs As Hashtable, ByVal src As String, Optional ByVal fileMode As FileMode = FileMode.Create) As Boolean
      Try
         With My.Computer.FileSystem
            Using fs As New FileStream(memFile, fileMode)
               Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
               ' Mono can't serialize a Hashtable.Synchronized wrapper, so a plain copy is written.
               SyncLock hs.SyncRoot
                  ' Holding SyncRoot keeps code that locks the same object from changing hs while
                  ' the copy is taken and written. The copy is shallow: values are shared with hs.
                  Dim plain As New Hashtable(hs)
                  For Each de As DictionaryEntry In hs
                     ' Only tables stored directly as values of hs are unwrapped, one level deep;
                     ' synchronized tables nested further down are written as they are.
                     If TypeOf de.Value Is Hashtable AndAlso CType(de.Value, Hashtable).IsSynchronized Then plain(de.Key) = New Hashtable(CType(de.Value, Hashtable))
                  Next
                  bf.Serialize(fs, plain)
               End SyncLock
            End Using
         End With
         Return True
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SaveMemFileFromHashtable--" & src & ex.StackTrace)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Writes the whole non-generic Queue as one BinaryFormatter segment; FileMode.Append stacks
   ''' segments for ReadMemFile2Queue. Unlike the Hashtable version, no lock is taken here.
   ''' </summary>
   Public Function SaveMemFileFromQueue(ByVal memFile As String, ByVal hs As Queue, ByVal src As String, Optional ByVal fileMode As FileMode = FileMode.Create) As Boolean
      Try
         With My.Computer.FileSystem
            Using fs As New FileStream(memFile, fileMode)
               Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
               bf.Serialize(fs, hs)
            End Using
         End With
         Return True
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SaveMemFileFromQueue--" & src)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Overload for Queue(Of KeyValuePair(Of String, String)), read back by
   ''' ReadMemFile2QueueKeyValueString; each call writes the queue as one segment.
   ''' </summary>
   Public Function SaveMemFileFromQueue(ByVal memFile As String, ByVal hs As Queue(Of KeyValuePair(Of String, String)), ByVal src As String, Optional ByVal fileMode As FileMode = FileMode.Create) As Boolean
      Try
         With My.Computer.FileSystem
            Using fs As New FileStream(memFile, fileMode)
               Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
               bf.Serialize(fs, hs)
            End Using
         End With
         Return True
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SaveMemFileFromQueue--" & src)
      End Try
      Return False
   End Function

#End Region

#Region "时间相关"
   ''' <summary>
   ''' Parses a ten-character text laid out as hour, minute, day, month and two-digit year at
   ''' positions 1–2, 3–4, 5–6, 7–8 and 9–10; seconds are always 0 and years fall in 2000–2099.
   ''' Short or non-numeric text, or an impossible date, throws to the caller.
   ''' </summary>
   Public Function GetZhthFormatDate(ByVal dateStr As String) As Date
      Dim hh As Byte = CByte(Mid(dateStr, 1, 2))
      Dim mi As Byte = CByte(Mid(dateStr, 3, 2))
      Dim ee As Byte = CByte(Mid(dateStr, 5, 2))
      Dim dd As Byte = CByte(Mid(dateStr, 7, 2))
      Dim yy As Integer = CDbl(Mid(dateStr, 9, 2)) + 2000
      ' ee, from positions 5–6, is the day and dd, from positions 7–8, is the month, which is why
      ' they appear in this order in the constructor call.
      Dim dt As Date = New Date(yy, dd, ee, hh, mi, 0)
      Return dt
   End Function

   ''' <summary>
   ''' Returns the EnumChineseWeek member name for i, or Nothing when no member has that value.
   ''' </summary>
   Public Function GetChineseWeekName(ByVal i As Integer) As String
      Return [Enum].GetName(GetType(EnumChineseWeek), i)
   End Function
   Public Function GetChineseWeekName1(ByVal i As Integer) As String
      ' Shifts the index by one before the lookup: 0 gives the name for 1, and 6 wraps to 0.
      i = (i + 1) Mod 7
      Return [Enum].GetName(GetType(EnumChineseWeek), i)
   End Function
   Public Function GetIsEnableName(ByVal b As EnumIsEnabled) As String
      Return [Enum].GetName(GetType(EnumIsEnabled), b)
   End Function
   ''' <summary>
   ''' Applies GetParaAdd to both counters in place. GetParaAdd returns -1 to signal failure, and
   ''' then the old value of oila or oilb is kept.
   ''' </summary>
   Public Sub BatchOilLLJ(ByRef oila As Double, ByRef oilb As Double, ByVal dbOilA As Double, ByVal dbOilB As Double)
      Try
         Dim oila1 As Double = GetParaAdd(oila, dbOilA)
         If oila1 <> -1 Then
            oila = oila1
         End If
         Dim oilb1 As Double = GetParaAdd(oilb, dbOilB)
         If oilb1 <> -1 Then
            oilb = oilb1
         End If
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchOilLLJ")
      End Try
   End Sub
   ''' <summary>
   ''' Lifts a counter oilA that wraps at 100000 into the range of a reference value dbNum. When
   ''' dbNum is not larger, oilA comes back unchanged. Otherwise q is the number of whole 100000
   ''' blocks in dbNum (after rounding) and r its remainder, and oilA gets q blocks added; one extra
   ''' block is added when oilA is more than 5 below r and r exceeds 90000.
   ''' </summary>
   Private Function GetParaAdd(ByVal oilA As Double, ByVal dbNum As Double) As Double
      Try
         If dbNum > oilA Then
            Dim q As Integer = Math.Round(dbNum) \ 100000
            Dim r, t As Double
            r = dbNum Mod 100000
            t = oilA - r
            ' Cases are tested in order: t ≥ 0, then t < -5, then -5 ≤ t < 0. With oilA 60000 and
            ' dbNum 250000: q 2, r 50000, t 10000, result 260000. With oilA 1200 and dbNum 351000:
            ' q 3, r 51000, t -49800, r not above 90000, result 301200.
            Select Case t
               Case Is >= 0
                  oilA = oilA + 100000.0 * q
                  Return oilA
               Case Is < -5
                  ' With oilA 500 and dbNum 295000: q 2, r 95000, t -94500, and r above 90000 adds
                  ' one more block, giving 300500.
                  Return oilA + 100000.0 * q + IIf(Math.Abs(r) > 90000, 100000.0, 0)
               Case -5 To 0
                  oilA = oilA + 100000.0 * q
                  Return oilA
            End Select
         Else
            Return oilA
         End If
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetParaAdd")
      End Try
      ' Reached after an exception, or when t matches no case, e.g. when it is NaN; BatchOilLLJ
      ' reads -1 as keep the old value.
      Return -1
   End Function
#End Region

   ''' <summary>
   ''' Joins the items with "*" and no trailing star, e.g. {"a","b"} gives "a*b"; an empty list
   ''' gives an empty string. An item that itself holds "*" splits into several when read back with
   ''' GetListFromStringSplitByStar.
   ''' </summary>
   Public Function ConvertListToStringSplitByStar(ByVal l As List(Of String)) As String
      Dim s As String = String.Empty
      For Each k As String In l
         s = s & k & "*"
      Next
      If s.Length > 0 Then
         s = Mid(s, 1, s.Length - 1)
      End If
      Return s
   End Function
   ''' <summary>
   ''' Splits on "*" and drops empty pieces, so "a**b*" gives {"a","b"} and an empty string gives an
   ''' empty list.
   ''' </summary>
   Public Function GetListFromStringSplitByStar(ByVal s As String) As List(Of String)
      Dim tmp() As String = s.Split("*"c)
      Dim r As New List(Of String)
      For Each k As String In tmp
         If k.Length > 0 Then
            r.Add(k)
         End If
      Next
      Return r
   End Function
   ''' <summary>
   ''' Builds a date-suffixed table name from GetTablePrefixName: byDaily appends yyyyMMdd, byMonth
   ''' appends only the two-digit month, so every year shares one table per month; alert in March by
   ''' month gives "alert03". Any other store type gives an empty string.
   ''' </summary>
   Public Function GetTableName(ByVal recDate As Date, ByVal tableName As EnumTableName, ByVal isDaily As EnumTableStoreType) As String
      Try
         Select Case isDaily
            Case EnumTableStoreType.byDaily
               Return GetTablePrefixName(tableName) & recDate.ToString("yyyyMMdd")
            Case EnumTableStoreType.byMonth
               Return GetTablePrefixName(tableName) & recDate.Month.ToString("d2")
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTableName")
      End Try
      Return String.Empty
   End Function
   ''' <summary>
   ''' offline maps to the fixed prefix OfflineTable; every other member uses its own enum name, so
   ''' renaming an EnumTableName member changes the table it addresses.
   ''' </summary>
   Public Function GetTablePrefixName(ByVal tableName As EnumTableName) As String
      Dim s As String = String.Empty
      Try
         Select Case tableName
            Case EnumTableName.offline
               s = "OfflineTable"
            Case Else
               Return [Enum].GetName(GetType(EnumTableName), tableName)
         End Select
         Return s
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Resume, "GetTablePrefixName:")
      End Try
      Return s
   End Function
   ''' <summary>
   ''' Appends to dateInMonth one piece per calendar day (byDaily) or calendar month (byMonth)
   ''' covering startTime to endTime. Inner pieces end at 23:59:59 and the next one starts at
   ''' 00:00:01. Recursion stops only when both ends fall on the same day or month, so startTime
   ''' must not be after endTime; the depth equals the number of pieces.
   ''' </summary>
   Public Sub GetMonthStr(ByVal startTime As Date, ByVal endTime As Date, ByRef dateInMonth As List(Of DateInMonth), ByVal tableStoreType As EnumTableStoreType)
      Try
         Select Case tableStoreType
            Case EnumTableStoreType.byDaily
               Dim din As New DateInMonth
               ' Daily example: 10th 08:00 to 12th 09:00 gives 10th 08:00–23:59:59, 11th
               ' 00:00:01–23:59:59 and 12th 00:00:01–09:00.
               If endTime.Month = startTime.Month And endTime.Year = startTime.Year And endTime.Day = startTime.Day Then
                  din.StartDate = startTime
                  din.EndDate = endTime
                  dateInMonth.Add(din)
               Else
                  Dim dtTmp As Date = startTime
                  dtTmp = New Date(startTime.Year, startTime.Month, startTime.Day, 23, 59, 59)
                  din.StartDate = startTime
                  din.EndDate = dtTmp
                  dateInMonth.Add(din)
                  dtTmp = New Date(startTime.Year, startTime.Month, startTime.Day, 0, 0, 1)
                  dtTmp = DateAdd(DateInterval.Day, 1, dtTmp)
                  GetMonthStr(dtTmp, endTime, dateInMonth, tableStoreType)
               End If
            Case EnumTableStoreType.byMonth
               Dim dinMonth As New DateInMonth
               If endTime.Month = startTime.Month And endTime.Year = startTime.Year Then
                  dinMonth.StartDate = startTime
                  dinMonth.EndDate = endTime
                  dateInMonth.Add(dinMonth)
               Else
                  Dim dtMonth As Date = startTime
                  dtMonth = New Date(startTime.Year, startTime.Month, Date.DaysInMonth(startTime.Year, startTime.Month), 23, 59, 59)
                  dinMonth.StartDate = startTime
                  dinMonth.EndDate = dtMonth
                  dateInMonth.Add(dinMonth)
                  ' The next piece starts on the 1st of the following month at 00:00:01, so a
                  ' range from the 20th of one month to the 5th two months later yields three
                  ' pieces.
                  dtMonth = New Date(startTime.Year, startTime.Month, 1, 0, 0, 1)
                  dtMonth = DateAdd(DateInterval.Month, 1, dtMonth)
                  GetMonthStr(dtMonth, endTime, dateInMonth, tableStoreType)
               End If
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetMonthStr")
      End Try
   End Sub
   ''' <summary>
   ''' Same split as the byDaily branch of GetMonthStr, but the stop test compares only day and
   ''' month, so the same date in another year also ends the recursion.
   ''' </summary>
   Public Sub GetDayStr(ByVal startTime As Date, ByVal endTime As Date, ByRef dateInMonth As List(Of DateInMonth))
      Try
         Dim din As New DateInMonth
         If endTime.Day = startTime.Day And endTime.Month = startTime.Month Then
            din.StartDate = startTime
            din.EndDate = endTime
            dateInMonth.Add(din)
         Else
            Dim dtTmp As Date = startTime
            din.StartDate = startTime
            din.EndDate = New Date(startTime.Year, startTime.Month, startTime.Day, 23, 59, 59)
            dateInMonth.Add(din)
            dtTmp = New Date(startTime.Year, startTime.Month, startTime.Day, 0, 0, 1)
            dtTmp = DateAdd(DateInterval.Day, 1, dtTmp)
            GetDayStr(dtTmp, endTime, dateInMonth)
         End If
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetDayStr")
      End Try
   End Sub
   Public Function ConvertBooleanToByte(ByVal b As Boolean) As Byte
      Dim r As Byte
      Select Case b
         Case False
            r = 0
         Case True
            r = 1
      End Select
      Return r
   End Function
   Public Function ConvertBooleanToYesNo(ByVal b As Boolean) As String
      Return IIf(b, "是", "否")
   End Function
   Public Function ConvertYesNoToBoolean(ByVal yn As String) As Boolean
      Return IIf(yn = "是", True, False)
   End Function
   ''' <summary>
   ''' Only 1 maps to True; 0 and every other value give False.
   ''' </summary>
   Public Function ConvertByteToBoolean(ByVal b As Byte) As Boolean
      Dim r As Boolean
      Select Case b
         Case 1
            r = True
         Case 0
            r = False
      End Select
      Return r
   End Function
   ''' <summary>
   ''' Drops trailing zero bytes: {1,0,2,0,0} gives {1,0,2}. An empty or all-zero array comes back
   ''' unchanged, as the same array, because FindEndEmptyIndex returns -1; otherwise a new, shorter
   ''' array is returned.
   ''' </summary>
   Public Function RemoveEndEmptyBytes(ByVal b() As Byte) As Array
      Dim i As Integer = FindEndEmptyIndex(b)
      If i = -1 Then
         Return b
      Else
         Dim r(i) As Byte
         Array.Copy(b, 0, r, 0, i + 1)
         Return r
      End If
   End Function
   ''' <summary>
   ''' Returns the index of the last non-zero byte, or -1 when there is none.
   ''' </summary>
   Public Function FindEndEmptyIndex(ByVal rb() As Byte) As Integer
      Dim i As Integer = 0
      Dim r As Integer = -1
      For Each k As Byte In rb
         If k <> 0 Then
            r = i
         End If
         i += 1
      Next
      Return r
   End Function

#Region "方式"
   ''' <summary>
   ''' Maps a command enum to its wire text; members without an explicit case use their enum name,
   ''' and the result is lower-cased, so "Cmdlnzips" goes out as "cmdlnzips" and "Cmdalert,nbatch"
   ''' as "cmdalert,nbatch".
   ''' </summary>
   Public Function GetCmdStr(ByVal cmdType As EnumCommCmd) As String
      Dim c As String = String.Empty
      Try
         Select Case cmdType
            Case EnumCommCmd.cmdalertnormal
               c = "cmdalert,normal"
            Case EnumCommCmd.cmdalertbatch
               c = "Cmdalert,nbatch"
            Case EnumCommCmd.cmdalertpt
               c = "cmdalert,pt"
            Case EnumCommCmd.cmdalertln
               c = "cmdalert,ln"
            Case EnumCommCmd.cmdalertzone
               c = "cmdalert,zone"
            Case EnumCommCmd.cmdoffdl
               c = "cmdoffdl"
            Case EnumCommCmd.cmdoffdlbatch
               ' cmdoffdlbatch yields the same text as cmdoffdl, so the two cannot be told apart
               ' from the string.
               c = "cmdoffdl"
            Case EnumCommCmd.cmdlnzips
               c = "Cmdlnzips"
            Case EnumCommCmd.cmdlnzipslbegin
               c = "Cmdlnzipsl,begin"
            Case EnumCommCmd.cmdlnzipslend
               c = "Cmdlnzipsl,end"
            Case EnumCommCmd.cmdlnzipsllist
               c = "Cmdlnzipsl,list"
            Case EnumCommCmd.cmdtangcidetails
               c = "Cmdtangci,details"
            Case EnumCommCmd.cmdtangcilist
               c = "Cmdtangci,list"
            Case EnumCommCmd.cmdtangcisave
               c = "Cmdtangci,save"
            Case EnumCommCmd.cmdtangcisql
               c = "Cmdtangci,sql"
            Case EnumCommCmd.cmdvmasdel
               c = "Cmdvmas,del"
            Case EnumCommCmd.cmdvmasend
               c = "Cmdvmas,end"
            Case EnumCommCmd.cmdvmaslist
               c = "Cmdvmas,list"
            Case Else
               c = [Enum].GetName(GetType(EnumCommCmd), cmdType)
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCmdStr")
      End Try
      Return c.ToLower()
   End Function
   ''' <summary>
   ''' Text for each sub-command; any other member gives an empty string.
   ''' </summary>
   Public Function GetSubCmdStr(ByVal subCmd As EnumSubCmdType) As String
      Dim c As String = String.Empty
      Try
         Select Case subCmd
            Case EnumSubCmdType.begin
               c = "begin"
            Case EnumSubCmdType.end
               c = "end"
            Case EnumSubCmdType.list
               c = "list"
            Case EnumSubCmdType.error
               c = "error"
            Case EnumSubCmdType.add
               c = "add"
            Case EnumSubCmdType.delete
               c = "delete"
            Case EnumSubCmdType.update
               c = "update"
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetSubCmdStr")
      End Try
      Return c
   End Function
   ''' <summary>
   ''' Joins command, sub-command and vno. begin and end always include vno and end with ";":
   ''' cmdalertzone with begin and "A1" gives "cmdalert,zone,begin,A1;". list, add, update and
   ''' delete have no terminator and include vno only when addVno is True. Any other sub-command
   ''' gives an empty string.
   ''' </summary>
   Public Function GetCmdStr(ByVal cmdType As EnumCommCmd, ByVal subCmd As EnumSubCmdType, ByVal vno As String, Optional ByVal addVno As Boolean = False) As String
      Dim c As String = String.Empty
      Try
         Dim s As String = GetCmdStr(cmdType)
         Dim ss As String = GetSubCmdStr(subCmd)
         Select Case subCmd
            Case EnumSubCmdType.begin, EnumSubCmdType.end
               c = s & "," & ss & "," & vno & ";"
            Case EnumSubCmdType.list, EnumSubCmdType.add, EnumSubCmdType.update, EnumSubCmdType.delete
               If addVno Then
                  c = s & "," & ss & "," & vno
               Else
                  c = s & "," & ss
               End If
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCmdStr")
      End Try
      Return c
   End Function
   ''' <summary>
   ''' Acknowledgement form with the result enum written as its numeric Byte value: a result of 1
   ''' with addtional "ok" gives cmd,sub,1,ok; and a result above 255 throws, leaving the empty
   ''' string.
   ''' </summary>
   Public Function GetCmdStr(ByVal cmdType As EnumCommCmd, ByVal subCmd As EnumSubCmdType, ByVal result As EnumACKResult, ByVal addtional As String) As String
      Dim c As String = String.Empty
      Try
         Dim s As String = GetCmdStr(cmdType)
         Dim ss As String = GetSubCmdStr(subCmd)
         Dim r As Byte = result
         c = s & "," & ss & "," & r & "," & addtional & ";"
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCmdStr")
      End Try
      Return c
   End Function
   ''' <summary>
   ''' Upward form with the numeric centersn in the third field: centersn 7 gives
   ''' cmd,sub,7,addtional; with the terminator.
   ''' </summary>
   Public Function GetSendUpCmdStr(ByVal cmdType As EnumCommCmd, ByVal subCmd As EnumSubCmdType, ByVal centersn As Integer, ByVal addtional As String) As String
      Dim c As String = String.Empty
      Try
         Dim s As String = GetCmdStr(cmdType)
         Dim ss As String = GetSubCmdStr(subCmd)
         c = String.Format("{0},{1},{2},{3};", s, ss, centersn, addtional)
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetSendUpCmdStr")
      End Try
      Return c
   End Function
   ''' <summary>
   ''' Maps a heading in degrees to one of eight compass names; 0–21 and 338–359 both give north.
   ''' Headings outside 0–359, negatives included, match no case and give an empty string.
   ''' </summary>
   Public Function GetFangXiang(ByVal vAngle As Short) As String 'EnumFangXiang
      Dim vFangXiang As String = ""
      Try

         Select Case vAngle
            Case 0 To 21
               vFangXiang = "正北" 'EnumFangXiang.正北
            Case 22 To 67
               vFangXiang = "东北" 'EnumFangXiang.东北
            Case 68 To 113
               vFangXiang = "正东" 'EnumFangXiang.正东
            Case 114 To 157
               vFangXiang = "东南" 'EnumFangXiang.东南
            Case 158 To 203
               vFangXiang = "正南" 'EnumFangXiang.正南
            Case 204 To 247
               vFangXiang = "西南" 'EnumFangXiang.西南
            Case 248 To 291
               vFangXiang = "正西" 'EnumFangXiang.正西
            Case 292 To 337
               vFangXiang = "西北" 'EnumFangXiang.西北
            Case 338 To 359
               vFangXiang = "正北" 'EnumFangXiang.正北
         End Select
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetFangXiang")
      End Try
      Return vFangXiang
   End Function
#End Region
   ''' <summary>
   ''' Starts from the EnumGBAlarm member name; 超速报警 gets alertNumber and "KM/H" appended, 震动报警 the
   ''' bare number, and other alarms keep the name alone.
   ''' </summary>
   Public Function GetAlertStr(ByVal alertType As EnumGBAlarm, ByVal alertNumber As String) As String
      Try
         Dim s As String = [Enum].GetName(GetType(EnumGBAlarm), alertType)
         Select Case alertType
            Case EnumGBAlarm.超速报警
               s &= alertNumber & "KM/H"
            Case EnumGBAlarm.震动报警
               s &= alertNumber
         End Select
         Return s
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAlertStr")
      End Try
      Return String.Empty
   End Function


#Region "格式化轨迹串"

   ''' <summary>
   ''' Collapses consecutive equal points, writing "*" after each kept one: "a*a*b*" and "a*a*b"
   ''' both give "a*b*".
   ''' </summary>
   Public Function RemoveSamePoints(ByVal lngLatStr As String) As String
      Dim ttOne() As String = lngLatStr.Split("*"c)
      Dim sb As New StringBuilder
      Dim i As Integer = 1
      Dim ttNext As String = String.Empty
      ttNext = ttOne(0)
      ' Each token is compared with the one before it, and the earlier token is written only when
      ' they differ. For "a*a*b*" the tokens are a, a, b and an empty one: the second a matches, b
      ' writes "a*", the empty token writes "b*", and the final empty token is left out.
      Do While i < ttOne.Length
         If ttOne(i) <> ttNext Then
            sb.Append(ttNext)
            sb.Append("*")
         End If
         ttNext = ttOne(i)
         i += 1
      Loop
      If ttNext <> "" Then sb.Append(ttNext).Append("*")
      Return sb.ToString
   End Function

   ''' <summary>
   ''' Converts decimal degrees to the degrees-and-minutes form DDDMM.MMMM with four decimals: 113.5
   ''' becomes 113 × 100 + 0.5 × 60 = 11330.0000.
   ''' </summary>
   Public Function ConvertLngLatToString(ByVal lng As Double) As String
      Dim i As Double = Int(lng)
      Dim g As Double = i * 100 + (lng - i) * 60
      Return g.ToString("f4")
   End Function

#End Region

#Region "打印数组"
   ''' <summary>
   ''' Writes bytes to the console as hex, sixteen values per line; isFour pads each value to four
   ''' digits, so &amp;H0A prints as 000A instead of 0A. For Each widens each byte to UInt64 before
   ''' formatting.
   ''' </summary>
   Public Sub PrintHexTable(ByVal b() As Byte, ByVal isFour As Boolean)
      Dim iRows As Integer = 1
      Dim sb As New StringBuilder
      For Each kByte As UInt64 In b
         If isFour Then
            sb.AppendFormat("{0} ", kByte.ToString("X4"))
         Else
            sb.AppendFormat("{0} ", kByte.ToString("X2"))
         End If

         ' iRows counts values on the current line; after a line of sixteen is written it is reset
         ' to 0 and incremented straight away, so counting restarts at 1.
         If iRows Mod 16 = 0 Then
            Console.WriteLine(sb.ToString)
            iRows = 0
            sb.Length = 0
         End If
         iRows += 1
      Next
   End Sub
#End Region
   ''' <summary>
   ''' Numbers only visible rows, 1, 2, 3 and on, in their header cells, so the numbering stays
   ''' consecutive when some rows are hidden.
   ''' </summary>
   Public Sub DisplayDatagridViewHeader(ByVal dgvl As DataGridView)
      Try
         With dgvl
            Dim i As Integer = 0
            For Each kdgvr As DataGridViewRow In .Rows
               If kdgvr.Visible Then
                  i += 1
                  kdgvr.HeaderCell.Value = CStr(i)
               End If
            Next
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "DGVL_RowAdd")
      End Try

   End Sub
   ''' <summary>
   ''' Sets one row's header to its 1-based number and scrolls the grid to the last row; dgvl is
   ''' ByRef but never reassigned.
   ''' </summary>
   Public Sub DisplayDatagridViewRowHeader(ByRef dgvl As DataGridView, ByVal rowIndex As Integer)
      Try
         dgvl.Rows(rowIndex).HeaderCell.Value = CStr(rowIndex + 1)
         dgvl.FirstDisplayedScrollingRowIndex = dgvl.Rows.Count - 1
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "DisplayDatagridViewRowHeader")
      End Try
   End Sub
   ''' <summary>
   ''' Fills sendMsg as a position request for a mobile phone under AckGetPosForMobile:
   ''' MyRemoteHostIP carries the phone number and MyRecBytesTotal the SearchAddrType value.
   ''' </summary>
   Public Sub SetPhoneAddr(ByVal tid As String, ByVal phoneNum As String, ByRef sendMsg As ClassSendMsg, ByVal addrType As SearchAddrType)
      Try
         With sendMsg
            .MyTerminalID = tid
            .MyProtocolNo = AckInfo.AckGetPosForMobile
            .MyRemoteHostIP = phoneNum
            .MyRecDate = Now()
            .MyRecBytesTotal = addrType
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SetPhoneAddr")
      End Try
   End Sub
   Public Function ConvertToTwo(ByVal i As Integer) As String
      Return i.ToString("d2")
   End Function
   ''' <summary>
   ''' Returns recDate when its year matches the current year, and the current time otherwise.
   ''' </summary>
   Public Function GetDate(ByVal recDate As Date) As Date
      Try
         Return IIf(Now.Year <> recDate.Year, Now, recDate)
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetDate")
      End Try
      Return Now
   End Function

#Region "声讯提醒"
   ''' <summary>
   ''' Builds a message under AckDemoInfo: the text goes in MyRemoteHostIP, tag in MySendInfoSeq and
   ''' subCmd in MyRecBytesTotal. An empty tid gives Nothing; a Nothing tid throws on Length, is
   ''' logged and also gives Nothing.
   ''' </summary>
   Public Function SendMemoInfo(ByVal sendStr As String, ByVal tid As String, ByVal subCmd As EnumCommCmd, Optional ByVal tag As String = "") As ClassSendMsg
      Try
         Dim sm As New ClassSendMsg
         If tid.Length = 0 Then
            Return Nothing
         Else
            sm.MyTerminalID = tid
         End If

         sm.MyProtocolNo = AckInfo.AckDemoInfo
         sm.MyRemoteHostIP = sendStr
         sm.MySendInfoSeq = tag
         sm.MyRecBytesTotal = subCmd
         Return sm
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendMemoInfo")
      End Try
      Return Nothing
   End Function
#End Region

#Region "录音推送"
   ''' <summary>
   ''' Packs a voice broadcast into ClassSendMsg fields under voiceCastInfo: sendStr to
   ''' MyRemoteHostIP, subCmd to MyRecBytesTotal, centersn to MyRemotePort, callID to MyRecInterval,
   ''' fei to MyRecLatitude, yuE to MyRecLongtitude, callPhone to MySendInfoSeq, driverAddr to Tag
   ''' and totalAckCount to Distance; ackVno is both terminal ID and Vno. Readers of the message
   ''' must use the same mapping.
   ''' </summary>
   Public Function SendVoiceCastInfo(ByVal sendStr As String, ByVal subCmd As EnumCommCmd, ByVal centersn As Integer, ByVal callID As UInt16, ByVal callPhone As String, ByVal ackVno As String, ByVal driverAddr As String, ByVal fei As Single, ByVal yuE As Single, ByVal totalAckCount As Integer, ByVal voiceData() As Byte) As ClassSendMsg
      Try
         Dim sm As New ClassSendMsg
         With sm
            .MyTerminalID = ackVno
            .MyProtocolNo = AckInfo.voiceCastInfo
            .MyRemoteHostIP = sendStr
            .MyRecBytesTotal = subCmd
            .MyRemotePort = centersn
            .MyRecInterval = callID
            .MyRecLatitude = fei
            .MyRecLongtitude = yuE
            .Vno = ackVno
            .Tag = driverAddr
            .MySendInfoSeq = callPhone
            .Distance = totalAckCount

            If voiceData Is Nothing Then
               .srcHexData = ""
            Else
               ' The audio becomes an uppercase hex string without dashes, e.g. {&H1A,&H02} gives
               ' "1A02", which is then passed through ModuleZip.ZipNs; Nothing audio gives an
               ' empty srcHexData.
               .srcHexData = ModuleZip.ZipNs(BitConverter.ToString(voiceData).Replace("-", ""), Base64FormattingOptions.None)

            End If
         End With
         Return sm
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendVoiceCastInfo" & ex.StackTrace)
      End Try
      Return Nothing
   End Function
#End Region
   ''' <summary>
   ''' Fills the caller's sm as a driver-card event under AckCmdDriverCard: the work state goes to
   ''' MyRecBytesTotal, the card number with every "#" removed to MyRemoteHostIP, and driverName to
   ''' MySendInfoSeq. MyRecDate and SystemTime both get the local clock.
   ''' </summary>
   Public Sub SendICCard(ByVal tid As String, ByVal d As EnumDriverWorkState, ByRef sm As ClassSendMsg, ByVal driverName As String, ByVal driverCard As String)
      Try
         With sm
            .MyTerminalID = tid
            .MyProtocolNo = AckInfo.AckCmdDriverCard
            .MyRecDate = Now()
            .SystemTime = Now
            .MyRecBytesTotal = d
            .MyRemoteHostIP = driverCard
            .MyRemoteHostIP = .MyRemoteHostIP.Replace("#", "")
            .MySendInfoSeq = driverName
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendICCard")
      End Try
   End Sub
#Region "广播发布"
   ''' <summary>
   ''' Builds a broadcast message for the fixed terminal ID of fifteen zeros; MyRemotePort carries
   ''' centersn and MyRecBytesTotal carries subCmd.
   ''' </summary>
   Public Function SendBroadCastInfo(ByVal sendStr As String, ByVal subCmd As EnumCommCmd, ByVal centersn As Integer, Optional ByVal tag As String = "") As ClassSendMsg
      Try
         Dim sm As New ClassSendMsg
         sm.MyTerminalID = "000000000000000"
         sm.MyProtocolNo = AckInfo.broadCastInfo
         sm.MyRemoteHostIP = sendStr
         sm.MySendInfoSeq = tag
         sm.MyRecBytesTotal = subCmd
         sm.MyRemotePort = centersn
         Return sm
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendBroadCastInfo")
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Byte overload: the payload is stored as uppercase hex without dashes, two characters per
   ''' byte, so 10 bytes become 20 characters; a Nothing array throws and gives Nothing after
   ''' logging.
   ''' </summary>
   Public Function SendBroadCastInfo(ByVal recBytes() As Byte, ByVal subCmd As EnumCommCmd, ByVal centersn As Integer, Optional ByVal tag As String = "") As ClassSendMsg
      Try
         Dim sm As New ClassSendMsg
         sm.MyTerminalID = "000000000000000"
         sm.MyProtocolNo = AckInfo.broadCastInfo
         sm.MyRemoteHostIP = BitConverter.ToString(recBytes).Replace("-", "")
         sm.MySendInfoSeq = tag
         sm.MyRecBytesTotal = subCmd
         sm.MyRemotePort = centersn
         Return sm
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendBroadCastInfo")
      End Try
      Return Nothing
   End Function
#End Region

#Region "光标"
   ''' <summary>
   ''' Parses the name case-insensitively, so "arrow" and "ARROW" both work; Nothing, an unknown
   ''' name or any parse failure gives Arrow.
   ''' </summary>
   Public Function GetCursorTypeFromStr(ByVal s As String) As EnumCursorType
      Try
         If s Is Nothing Then
            Return EnumCursorType.Arrow
         Else
            Dim r As EnumCursorType = [Enum].Parse(GetType(EnumCursorType), s, True)
            Return r
         End If
      Catch ex As Exception
         Return EnumCursorType.Arrow
      End Try
   End Function
   Public Function GetCursorTagStr(ByVal t As EnumCursorType) As String
      Return [Enum].GetName(GetType(EnumCursorType), t)
   End Function
#End Region
   Public Function GetMenuFontColor() As Color
      Return Color.FromArgb(228, 228, 228)
   End Function
   Public Function GetMenuBackGroundColor() As Color
      Return Color.FromArgb(83, 83, 83)
   End Function

   Public Function GetTabPageBackGroundColor() As Color
      Return Color.FromArgb(227, 239, 255)
   End Function
   ''' <summary>
   ''' Builds a closed rounded-rectangle path clockwise from the top-left corner using four quarter
   ''' arcs in boxes of radius - 1; GraphicsPath joins consecutive arcs with straight edges and
   ''' CloseFigure adds the last one. rect is shifted up and left by one pixel first; being a
   ''' structure passed ByVal, the caller's value is unchanged.
   ''' </summary>
   Public Function CreateRoundedRectPath1(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
      rect.Offset(-1, -1)
      Dim roundedRect As New GraphicsPath()
      Dim arc As New Rectangle(rect.Location, New Size(CInt(radius - 1), CInt(radius - 1)))
      roundedRect.AddArc(arc, 180, 90)
      arc.X = CInt(rect.Right - radius)
      roundedRect.AddArc(arc, 270, 90)
      arc.Y = CInt(rect.Bottom - radius)
      roundedRect.AddArc(arc, 0, 90)
      arc.X = rect.Left
      roundedRect.AddArc(arc, 90, 90)
      roundedRect.CloseFigure()
      Return roundedRect
   End Function
   ''' <summary>
   ''' Variant that adds each edge and arc explicitly, clockwise starting along the top edge; the
   ''' top and left sides sit one pixel outside rect while the right and bottom lie on it. Arcs use
   ''' boxes of the full radius, and no CloseFigure call is made.
   ''' </summary>
   Public Function CreateRoundedRectPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
      Dim path As New GraphicsPath()

      path.AddLine(rect.Left + radius - 2, rect.Top - 1, rect.Right - radius, rect.Top - 1)
      path.AddArc(rect.Right - radius, rect.Top - 1, radius, radius, 270, 90)
      path.AddLine(rect.Right, rect.Top + radius, rect.Right, rect.Bottom - radius)
      path.AddArc(rect.Right - radius, rect.Bottom - radius, radius, radius, 0, 90)
      path.AddLine(rect.Right - radius, rect.Bottom, rect.Left + radius, rect.Bottom)
      path.AddArc(rect.Left - 1, rect.Bottom - radius, radius, radius, 90, 90)
      path.AddLine(rect.Left - 1, rect.Top + radius, rect.Left - 1, rect.Bottom - radius)
      path.AddArc(rect.Left - 1, rect.Top - 1, radius, radius, 180, 90)

      Return path
   End Function
#Region "用户"
   ''' <summary>
   ''' Removes "*" and replaces ASCII comma, semicolon and "#" with their full-width forms, so user
   ''' text cannot split the star lists and comma/semicolon command strings this module builds;
   ''' "a,b;c*" becomes "a，b；c". Nothing is left as Nothing.
   ''' </summary>
   Public Sub ReplaceStrWithCaps(ByRef s As String)
      If Not s Is Nothing Then
         s = s.Replace("*", "")
         s = s.Replace(",", "，")
         s = s.Replace(";", "；")
         s = s.Replace("#", "＃")
      End If
   End Sub
   ''' <summary>
   ''' Cleans each listed text field of v; passing a property to a ByRef parameter makes VB write
   ''' the cleaned value back into the property after each call.
   ''' </summary>
   Public Sub ReplaceStrInVehicleInfo(ByRef v As ClassVehicleInfo)
      Try
         With v
            ReplaceStrWithCaps(.CarColor)
            ReplaceStrWithCaps(.CarModel)
            ReplaceStrWithCaps(.VehicleType)
            ReplaceStrWithCaps(.VehicleNO)
            ReplaceStrWithCaps(.CheJiaoHao)
            ReplaceStrWithCaps(.SimNo)
            ReplaceStrWithCaps(.TId)
            ReplaceStrWithCaps(.QueryPwd)
            ReplaceStrWithCaps(.GongSi)
            ReplaceStrWithCaps(.FaDongJiHao)
            ReplaceStrWithCaps(.OwnerId)
            ReplaceStrWithCaps(.OwnerPhone1)
            ReplaceStrWithCaps(.OwnerMobileTelephone)
            ReplaceStrWithCaps(.OwnerAddress)
            ReplaceStrWithCaps(.Owner)
            ReplaceStrWithCaps(.groupName)
            ReplaceStrWithCaps(.Email)
            ReplaceStrWithCaps(.FirstUserName)
            ReplaceStrWithCaps(.FirstUserPhone)
            ReplaceStrWithCaps(.SecondUserName)
            ReplaceStrWithCaps(.SecondUserPhone)
            ReplaceStrWithCaps(.Yzbm)
            ReplaceStrWithCaps(.MemoInfo)
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReplaceStrInVehicleInfo")

      End Try
   End Sub


   ''' <summary>
   ''' True when any row's colName cell equals vno, compared late-bound as values; an unknown column
   ''' name throws to the caller, as there is no handler here.
   ''' </summary>
   Public Function IsDataGridViewContainsRow(ByVal dgv As DataGridView, ByVal vno As String, ByVal colName As String) As Boolean
      For Each kdgvr As DataGridViewRow In dgv.Rows
         If kdgvr.Cells(colName).Value = vno Then
            Return True
         End If
      Next
      Return False

   End Function

   ''' <summary>
   ''' 显示所有用户信息
   ''' </summary>
   ''' <param name="tv"></param>
   ''' <param name="rootUser"></param>
   ''' <param name="uiList"></param>
   ''' <remarks></remarks>
   Public Sub UserInfoTree(ByVal tv As TreeView, ByVal rootUser As ClassUserInfo, ByVal uiList As List(Of ClassUserInfo))
      ' Rebuilds the tree from scratch: the root user becomes the only top-level node, its
      ' descendants are added recursively under Nodes(0), and the whole tree is sorted by text.
      ' BeginUpdate and EndUpdate bracket the work so the control redraws once.
      Try
         With tv
            .BeginUpdate()
            .Nodes.Clear()
            CreateRootUserInTree(tv, rootUser)
            CreateUserInTree(.Nodes(0), uiList)
            .Sort()
            .EndUpdate()
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "UserInfoTree")
      End Try
   End Sub
   Public Sub CreateUserInTree(ByVal tn As TreeNode, ByVal uiList As List(Of ClassUserInfo))
      Try
         With tn
            ' Children are users whose BelongsTo equals the CenterSN stored in tn.Name; node names
            ' hold CenterSN so each level can parse them back with CInt for the next.
            Dim tmpUI As List(Of ClassUserInfo) = GetSubUserList(CInt(.Name), uiList)
            For Each ui As ClassUserInfo In tmpUI
               Dim tmpTReeNode As New TreeNode
               tmpTReeNode.Name = ui.CenterSN
               tmpTReeNode.Text = ui.UserName
               tmpTReeNode.ToolTipText = ui.LocalLevel
               ' A CenterSN already present among tn's children is skipped, so duplicate users in
               ' uiList appear once under the same parent.
               If Not .Nodes.ContainsKey(tmpTReeNode.Name) Then
                  Dim i As Integer = .Nodes.Add(tmpTReeNode)
                  CreateUserInTree(.Nodes(i), uiList)
               End If
            Next
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "CreateUserInTree")
      End Try
   End Sub

   ''' <summary>
   ''' Returns the users whose BelongsTo equals centersn, in uiList order; an empty list when none
   ''' match.
   ''' </summary>
   Public Function GetSubUserList(ByVal centersn As Integer, ByVal uiList As List(Of ClassUserInfo)) As List(Of ClassUserInfo)
      Try
         Dim uiListSub As New List(Of ClassUserInfo)
         For Each ui As ClassUserInfo In uiList
            If ui.BelongsTo = centersn Then
               uiListSub.Add(ui)
            End If
         Next
         Return uiListSub
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetSubUserList")
      End Try
      Return Nothing
   End Function

   ''' <summary>
   ''' Adds the root user as a top-level node keyed by CenterSN, or replaces the existing node with
   ''' that key. UserInfoTree clears the nodes first, so there the Add branch is taken.
   ''' </summary>
   Public Sub CreateRootUserInTree(ByVal tn As TreeView, ByVal u As ClassUserInfo)
      Try
         With tn
            Dim tmpTReeNode As New TreeNode
            tmpTReeNode.Name = u.CenterSN
            tmpTReeNode.Text = u.UserName
            tmpTReeNode.ToolTipText = u.LocalLevel
            If Not .Nodes.ContainsKey(tmpTReeNode.Name) Then
               .Nodes.Add(tmpTReeNode)
            Else
               .Nodes(.Nodes.IndexOfKey(tmpTReeNode.Name)) = tmpTReeNode
            End If
         End With
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "CreateRootUserInTree")
      End Try
   End Sub
   ''' <summary>
   ''' Returns the name of right r as stored in EnumUserRightsList and sets right to the matching
   ''' flag of u; for a member with no case here right keeps its previous value. The result is the
   ''' name string, or Nothing for a value outside the enum.
   ''' </summary>
   Public Function GetRightsStr(ByVal r As EnumUserRightsList, ByRef right As Boolean, ByVal u As ClassUserInfo) As Object
      Dim s As String = String.Empty
      With u
         s = [Enum].GetName(GetType(EnumUserRightsList), r)
         Select Case r
            Case EnumUserRightsList.添加用户
               right = .AddUser
            Case EnumUserRightsList.添加车辆
               right = .AddVehicle
            Case EnumUserRightsList.断油
               right = .AllowCut
            Case EnumUserRightsList.监听
               right = .AllowListen
            Case EnumUserRightsList.布防
               right = .ArrVehicle
            Case EnumUserRightsList.删除用户
               right = .DeleteUser
            Case EnumUserRightsList.撤防
               right = .DelVehicle
            Case EnumUserRightsList.设置用户过期
               right = .ModifyEndServerDate
            Case EnumUserRightsList.设置车辆过期
               right = .ModifyEndVehicleServerDate
            Case EnumUserRightsList.修改编号
               right = .ModifyId
            Case EnumUserRightsList.修改IP
               right = .ModifyIP
            Case EnumUserRightsList.修改用户
               right = .ModifyUser
            Case EnumUserRightsList.修改车辆信息
               right = .ModifyVehicle
            Case EnumUserRightsList.设置油量
               right = .SetOilOM
            Case EnumUserRightsList.设置间隔
               right = .SetInterval
            Case EnumUserRightsList.设置越界提醒
               right = .SetDistanceTip
            Case EnumUserRightsList.补报在线轨迹
               right = .BatchGpsLiXian
            Case EnumUserRightsList.补报报警
               right = .BatchAlert
            Case EnumUserRightsList.手动拍照
               right = .ManualTakePhoto
            Case EnumUserRightsList.自动拍照间隔
               right = .AutoTakePhoto
            Case EnumUserRightsList.段报
               right = .MultiReport
            Case EnumUserRightsList.五明细分析
               right = .OilReport
            Case EnumUserRightsList.扩展明细
               right = .ExtendReport
            Case EnumUserRightsList.普通明细
               right = .NormalReport
            Case EnumUserRightsList.两终端距离
               right = .TerminalDistanceReport
            Case EnumUserRightsList.五类数据管理
               right = .FiveDataManage
            Case EnumUserRightsList.物力配置
               right = .ContractReportManage
            Case EnumUserRightsList.信息管理
               right = .VehicleInfoManage
            Case EnumUserRightsList.路线配置
               right = .ptLineRegionSet
            Case EnumUserRightsList.防拆报警
               right = .SealAlert
            Case EnumUserRightsList.禁止车辆工作
               right = .DisableCarUse
            Case EnumUserRightsList.日报
               right = .dailyReport
            Case EnumUserRightsList.企运
               right = .QiYun
            Case EnumUserRightsList.发送日志
               right = .imeiSendMsgQuery
            Case EnumUserRightsList.转发存储管理
               right = .transmitStoreManage
            Case EnumUserRightsList.司机管理
               right = .driverManage
            Case EnumUserRightsList.代码管理
               right = .codeTableManage
            Case EnumUserRightsList.天气管理
               right = .weatherManage
            Case EnumUserRightsList.发送天气短信
               right = .sendWeatherSms
            Case EnumUserRightsList.出租车计费设置
               right = .taxiFeeSet
            Case EnumUserRightsList.交易审核
               right = .tradeReviewRight
            Case EnumUserRightsList.注册审核
               right = .regReviewRight
         End Select
      End With
      Return s
   End Function
   ''' <summary>
   ''' Enum.Parse by exact, case-sensitive name; an unknown name throws ArgumentException to the
   ''' caller.
   ''' </summary>
   Public Function GetRightEnum(ByVal s As String) As Object
      Return [Enum].Parse(GetType(EnumUserRightsList), s)
   End Function
   ''' <summary>
   ''' Sets one right on u from the name s: the new flag is checked And the same flag of
   ''' oriUserInfo, so u can never gain a right that oriUserInfo lacks, while unchecking always
   ''' clears it. An unknown name throws from GetRightEnum.
   ''' </summary>
   Public Sub SetUserInfoRight(ByRef u As ClassUserInfo, ByVal s As String, ByVal oriUserInfo As ClassUserInfo, ByVal checked As Boolean)
      Dim r As EnumUserRightsList = CUInt(GetRightEnum(s))
      With u
         Select Case r
            Case EnumUserRightsList.添加用户
               .AddUser = checked And oriUserInfo.AddUser
            Case EnumUserRightsList.修改用户
               .ModifyUser = checked And oriUserInfo.ModifyUser
            Case EnumUserRightsList.删除用户
               .DeleteUser = checked And oriUserInfo.DeleteUser
            Case EnumUserRightsList.添加车辆
               .AddVehicle = checked And oriUserInfo.AddVehicle
            Case EnumUserRightsList.布防
               .ArrVehicle = checked And oriUserInfo.ArrVehicle
            Case EnumUserRightsList.撤防
               .DelVehicle = checked And oriUserInfo.DelVehicle
            Case EnumUserRightsList.设置间隔
               .SetInterval = checked And oriUserInfo.SetInterval
            Case EnumUserRightsList.断油
               .AllowCut = checked And oriUserInfo.AllowCut
            Case EnumUserRightsList.监听
               .AllowListen = checked And oriUserInfo.AllowListen
            Case EnumUserRightsList.修改编号
               .ModifyId = checked And oriUserInfo.ModifyId
            Case EnumUserRightsList.修改IP
               .ModifyIP = checked And oriUserInfo.ModifyIP
            Case EnumUserRightsList.设置车辆过期
               .ModifyEndVehicleServerDate = checked And oriUserInfo.ModifyEndVehicleServerDate
            Case EnumUserRightsList.设置用户过期
               .ModifyEndServerDate = checked And oriUserInfo.ModifyEndServerDate
            Case EnumUserRightsList.修改车辆信息
               .ModifyVehicle = checked And oriUserInfo.ModifyVehicle
            Case EnumUserRightsList.设置油量
               .SetOilOM = checked And oriUserInfo.SetOilOM
            Case EnumUserRightsList.设置越界提醒
               .SetDistanceTip = checked And oriUserInfo.SetDistanceTip
            Case EnumUserRightsList.补报在线轨迹
               .BatchGpsLiXian = checked And oriUserInfo.BatchGpsLiXian
            Case EnumUserRightsList.补报报警
               .BatchAlert = checked And oriUserInfo.BatchAlert
            Case EnumUserRightsList.手动拍照
               .ManualTakePhoto = checked And oriUserInfo.ManualTakePhoto
            Case EnumUserRightsList.自动拍照间隔
               .AutoTakePhoto = checked And oriUserInfo.AutoTakePhoto
            Case EnumUserRightsList.五明细分析
               .OilReport = checked And oriUserInfo.OilReport
            Case EnumUserRightsList.扩展明细
               .ExtendReport = checked And oriUserInfo.ExtendReport
            Case EnumUserRightsList.普通明细
               .NormalReport = checked And oriUserInfo.NormalReport
            Case EnumUserRightsList.两终端距离
               .TerminalDistanceReport = checked And oriUserInfo.TerminalDistanceReport
            Case EnumUserRightsList.段报
               .MultiReport = checked And oriUserInfo.MultiReport
            Case EnumUserRightsList.信息管理
               .VehicleInfoManage = checked And oriUserInfo.VehicleInfoManage
            Case EnumUserRightsList.物力配置
               .ContractReportManage = checked And oriUserInfo.ContractReportManage
            Case EnumUserRightsList.五类数据管理
               .FiveDataManage = checked And oriUserInfo.FiveDataManage
            Case EnumUserRightsList.路线配置
               .ptLineRegionSet = checked And oriUserInfo.ptLineRegionSet
            Case EnumUserRightsList.防拆报警
               .SealAlert = checked And oriUserInfo.SealAlert
            Case EnumUserRightsList.禁止车辆工作
               .DisableCarUse = checked And oriUserInfo.DisableCarUse
            Case EnumUserRightsList.日报
               .dailyReport = checked And oriUserInfo.dailyReport
            Case EnumUserRightsList.企运
               .QiYun = checked And oriUserInfo.QiYun
            Case EnumUserRightsList.发送日志
               .imeiSendMsgQuery = checked And oriUserInfo.imeiSendMsgQuery
            Case EnumUserRightsList.代码管理
               .codeTableManage = checked And oriUserInfo.codeTableManage
            Case EnumUserRightsList.转发存储管理
               .transmitStoreManage = checked And oriUserInfo.transmitStoreManage
            Case EnumUserRightsList.司机管理
               .driverManage = checked And oriUserInfo.driverManage
            Case EnumUserRightsList.天气管理
               .weatherManage = checked And oriUserInfo.weatherManage
            Case EnumUserRightsList.发送天气短信
               .sendWeatherSms = checked And oriUserInfo.sendWeatherSms
            Case EnumUserRightsList.出租车计费设置
               .taxiFeeSet = checked And oriUserInfo.taxiFeeSet
            Case EnumUserRightsList.注册审核
               .regReviewRight = checked And oriUserInfo.regReviewRight
            Case EnumUserRightsList.交易审核
               .tradeReviewRight = checked And oriUserInfo.tradeReviewRight
         End Select
      End With
   End Sub

#End Region

#Region "报表状态"

   ''' <summary>
   ''' Converts "HH:mm" to seconds since midnight: "08:30" gives 8 × 3600 + 30 × 60 = 30600.
   ''' Anything after a second colon is ignored, text without a colon gives -1, and non-numeric
   ''' parts throw InvalidCastException.
   ''' </summary>
   Public Function ConvertHHmmToInt(ByVal recStr As String) As Integer
      If Not recStr.Contains(":") Then
         Return -1
      End If
      Dim tmp() As String = recStr.Split(":"c)
      If tmp.Length < 2 Then
         Return -1
      End If
      Return CDbl(tmp(0)) * 60 * 60 + CDbl((tmp(1))) * 60
   End Function

   ''' <summary>
   ''' Appends hour-aligned pieces of startTime to endTime to dinList: inner pieces end at :59:59
   ''' and the next starts on the following hour at :00:00, so 08:20–10:10 gives 08:20–08:59:59,
   ''' 09:00–09:59:59 and 10:00–10:10. An empty or reversed range adds nothing.
   ''' </summary>
   Public Sub SplitDateByHour(ByVal startTime As Date, ByVal endTime As Date, ByVal dinList As List(Of DateInMonth))
      If Date.Compare(startTime, endTime) >= 0 Then
         Exit Sub
      End If
      Dim din As New DateInMonth
      Dim oneHourLata As Date = DateAdd(DateInterval.Hour, 1, startTime)
      If Date.Compare(oneHourLata, endTime) < 0 Then
         Dim dtTmp As New Date(startTime.Year, startTime.Month, startTime.Day, startTime.Hour, 59, 59)
         With din
            .StartDate = startTime
            .EndDate = dtTmp
         End With
         dinList.Add(din)
         startTime = New Date(oneHourLata.Year, oneHourLata.Month, oneHourLata.Day, oneHourLata.Hour, 0, 0)
         SplitDateByHour(startTime, endTime, dinList)
      Else
         ' When endTime is less than an hour away but in the next clock hour, the range still
         ' crosses an hour boundary and is split there: 08:20–09:10 gives 08:20–08:59:59 and
         ' 09:00–09:10.
         If endTime.Hour = oneHourLata.Hour Then
            Dim dtTmp As New Date(startTime.Year, startTime.Month, startTime.Day, startTime.Hour, 59, 59)
            With din
               .StartDate = startTime
               .EndDate = dtTmp
            End With
            dinList.Add(din)
            startTime = New Date(oneHourLata.Year, oneHourLata.Month, oneHourLata.Day, oneHourLata.Hour, 0, 0)
            SplitDateByHour(startTime, endTime, dinList)
         Else
            With din
               .StartDate = startTime
               .EndDate = endTime
            End With
            dinList.Add(din)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Day version of SplitDateByHour, where oneHourLata is one day after startTime; inner pieces
   ''' end at 23:59:59 and the next starts at 00:00:00. 10th 08:00 to 11th 06:00 gives 10th
   ''' 08:00–23:59:59 and 11th 00:00:00–06:00.
   ''' </summary>
   Public Sub SplitDateByDay(ByVal startTime As Date, ByVal endTime As Date, ByVal dinList As List(Of DateInMonth))
      If Date.Compare(startTime, endTime) >= 0 Then
         Exit Sub
      End If
      Dim din As New DateInMonth
      Dim oneHourLata As Date = DateAdd(DateInterval.Day, 1, startTime)
      If Date.Compare(oneHourLata, endTime) < 0 Then
         Dim dtTmp As New Date(startTime.Year, startTime.Month, startTime.Day, 23, 59, 59)
         With din
            .StartDate = startTime
            .EndDate = dtTmp
         End With
         dinList.Add(din)
         startTime = New Date(oneHourLata.Year, oneHourLata.Month, oneHourLata.Day, 0, 0, 0)
         SplitDateByDay(startTime, endTime, dinList)
      Else
         If endTime.Day = oneHourLata.Day Then
            Dim dtTmp As New Date(startTime.Year, startTime.Month, startTime.Day, 23, 59, 59)
            With din
               .StartDate = startTime
               .EndDate = dtTmp
            End With
            dinList.Add(din)
            startTime = New Date(oneHourLata.Year, oneHourLata.Month, oneHourLata.Day, 0, 0, 0)
            SplitDateByDay(startTime, endTime, dinList)
         Else
            With din
               .StartDate = startTime
               .EndDate = endTime
            End With
            dinList.Add(din)
         End If
      End If
   End Sub
#End Region

   ''' <summary>
   ''' Sorts arr in place ascending and returns the first item, so the caller's array is left
   ''' reordered; an empty array throws IndexOutOfRangeException.
   ''' </summary>
   Public Function Min(ByVal arr() As Integer) As Integer
      Array.Sort(arr, Function(a, b) a.CompareTo(b))
      Return arr(0)
   End Function
   ''' <summary>
   ''' Sorts arr in place descending and returns the first item, with the same reordering and
   ''' empty-array behaviour as Min.
   ''' </summary>
   Public Function Max(ByVal arr() As Integer) As Integer
      Array.Sort(arr, Function(a, b) b.CompareTo(a))
      Return arr(0)
   End Function
   ''' <summary>
   ''' Reads the text as binary with the first character as the least significant bit: "110" gives 1
   ''' + 2 + 0 = 3. Each character goes through CByte, so a non-digit throws.
   ''' </summary>
   Public Function ConvertBinaryStrToInt64(ByVal s As String) As Int64
      Dim end1 As Integer = s.Length
      Dim n As Integer = 1
      Dim dbInt64 As Int64 = 0
      Do While n <= end1
         Dim i1 As Byte = CByte(Mid(s, n, 1))
         dbInt64 = dbInt64 + Math.Pow(2, n - 1) * i1
         n = n + 1
      Loop
      Return dbInt64
   End Function

   ''' <summary>
   ''' Converts DDDMM.MMMM back to decimal degrees, the inverse of ConvertLngLatToString: 11330.0
   ''' gives 113 + 30 / 60 = 113.5.
   ''' </summary>
   Public Function ConvertDDMMToD(ByVal lat As Double) As Double
      Dim d As Double = lat \ 100
      Dim m As Double = lat - d * 100
      Return d + m / 60
   End Function

   ''' <summary>
   ''' Values are scaled by 10000 and then rounded to a whole number, since VB's \ converts a Double
   ''' to Long first. That compares them to four decimal places, about 11 m of latitude. Of a run of
   ''' equal values the first and the last records are kept, and the track's last record always is.
   ''' </summary>
   Public Function FilterByLng(ByVal smList As List(Of ClassSendMsg)) As List(Of ClassSendMsg)
      Dim i As Integer = 0
      Dim r As New List(Of ClassSendMsg)
      Dim flag As Boolean = False

      ' Each record is compared with its successor; the last record has none and is added after
      ' the loop. An empty or one-record list skips the loop.
      Do While i < smList.Count - 1
         Dim sm0 As ClassSendMsg = smList(i)
         Dim sm1 As ClassSendMsg = smList(i + 1)
         If (sm1.MyRecLongtitude * 10000.0) \ 1 = (sm0.MyRecLongtitude * 10000.0) \ 1 Then
            If Not flag Then
               r.Add(sm0)
               flag = True
            End If
         Else
            flag = False
            r.Add(sm0)
         End If
         i += 1
      Loop
      If smList.Count > 0 Then r.Add(smList(smList.Count - 1))
      Return r
   End Function
   ''' <summary>
   ''' Keeps the points where the longitude/latitude slope changes, and always keeps the first and
   ''' last records. Points with no latitude change on either side are skipped whatever their longitude.
   ''' Slopes are compared for exact equality. An empty list is returned as is.
   ''' </summary>
   Public Function FilterByK(ByVal smList As List(Of ClassSendMsg)) As List(Of ClassSendMsg)
      If smList.Count = 0 Then
         Return smList
      End If
      Dim i As Integer = 1
      Dim r As New List(Of ClassSendMsg)
      r.Add(smList(0))
      Dim flag As Boolean = False
      Dim smold As ClassSendMsg = smList(0)
      Do While i < smList.Count - 1
         Dim sm0 As ClassSendMsg = smList(i)
         Dim sm1 As ClassSendMsg = smList(i + 1)
         ' smold is the last kept point, so each slope is measured from it rather than from the
         ' immediate predecessor; every kept point starts a new segment.
         If sm0.MyRecLatitude - smold.MyRecLatitude <> 0 And sm1.MyRecLatitude - sm0.MyRecLatitude <> 0 Then
            If (sm0.MyRecLongtitude - smold.MyRecLongtitude) / (sm0.MyRecLatitude - smold.MyRecLatitude) = (sm1.MyRecLongtitude - sm0.MyRecLongtitude) / (sm1.MyRecLatitude - sm0.MyRecLatitude) Then
               If Not flag Then
                  r.Add(sm0)
                  smold = sm0
                  flag = True
               End If
            Else
               flag = False
               r.Add(sm0)
               smold = sm0
            End If
         End If
         i += 1
      Loop
      If smList.Count > 1 Then r.Add(smList(smList.Count - 1))
      Return r
   End Function
   ''' <summary>
   ''' Keeps the first and last records of each run with an identical heading, as FilterByLng does.
   ''' </summary>
   Public Function FilterByAngle(ByVal smList As List(Of ClassSendMsg)) As List(Of ClassSendMsg)
      Dim i As Integer = 0
      Dim r As New List(Of ClassSendMsg)
      Dim flag As Boolean = False

      Do While i < smList.Count - 1
         Dim sm0 As ClassSendMsg = smList(i)
         Dim sm1 As ClassSendMsg = smList(i + 1)
         If Math.Abs(CShort(sm1.MyRecAngel - sm0.MyRecAngel)) = 0 Then
            If Not flag Then
               r.Add(sm0)
               flag = True
            End If
         Else
            flag = False
            r.Add(sm0)
         End If
         i += 1
      Loop
      If smList.Count > 0 Then r.Add(smList(smList.Count - 1))
      Return r
   End Function
   ''' <summary>
   ''' Latitude twin of FilterByLng: values compared at four decimal places, keeping the first and
   ''' last record of each run of equal latitudes plus the track's last record.
   ''' </summary>
   Public Function FilterByLat(ByVal smList As List(Of ClassSendMsg)) As List(Of ClassSendMsg)
      Dim i As Integer = 0
      Dim r As New List(Of ClassSendMsg)
      Dim flag As Boolean = False

      Do While i < smList.Count - 1
         Dim sm0 As ClassSendMsg = smList(i)
         Dim sm1 As ClassSendMsg = smList(i + 1)
         If (sm1.MyRecLatitude * 10000.0) \ 1 = (sm0.MyRecLatitude * 10000.0) \ 1 Then
            If Not flag Then
               r.Add(sm0)
               flag = True
            End If
         Else
            flag = False
            r.Add(sm0)
         End If
         i += 1
      Loop
      If smList.Count > 0 Then r.Add(smList(smList.Count - 1))
      Return r
   End Function
   ''' <summary>
   ''' Picks route suggestions between two named places from history rows loaded by
   ''' historyRoadInfoManager. Rows not above 70% of the longest distance are dropped; among the
   ''' rest the longest and shortest by distance and by duration are picked. The advice is the first
   ''' row flagged isBest = 1 if one exists, else the row nearest the average distance. No rows, or
   ''' an exception, gives Nothing.
   ''' </summary>
   Public Function GetBestRoad(ByVal sqlConn As SqlClient.SqlConnection, ByVal departureName As String, ByVal destinationsName As String, ByVal categoryType As EnumZenriRenCategoryType, ByVal historyRoadInfoManager As ClassHistoryRoadInfoManager) As ClassHistoryRoadinfoQueryAdvise
      Try
         Dim maxDistance As Double = 0
         Dim hriList As List(Of ClassHistoryRoadInfo) = historyRoadInfoManager.GetListByDepDes(sqlConn, departureName, destinationsName, categoryType)
         If hriList.Count > 0 Then
            maxDistance = hriList.Select(Function(hri As ClassHistoryRoadInfo) (hri.distance)).Max
         End If
         ' The isBest rows are taken from the full list before the 70% filter, in the order the
         ' manager returned them.
         Dim hriListNotbest As List(Of ClassHistoryRoadInfo) = hriList.Select(Function(hri As ClassHistoryRoadInfo) hri).Where(Function(hri As ClassHistoryRoadInfo) (hri.isBest = 1)).ToList
         ' Distances 100, 80 and 60 give a threshold of 70 and keep 100 and 80; the test is
         ' strict, so a row at exactly 70 is dropped.
         hriList = hriList.Select(Function(hri As ClassHistoryRoadInfo) hri).Where(Function(hri As ClassHistoryRoadInfo) hri.distance > maxDistance * 0.7).ToList


         Dim hqa As New ClassHistoryRoadinfoQueryAdvise
         If Not hriList Is Nothing Then
            If hriList.Count > 0 Then
               ' The list is re-sorted for each pick, so after the four picks it is ordered by
               ' duration unless the fallback branch sorts it again.
               hriList.Sort(Function(a As ClassHistoryRoadInfo, b As ClassHistoryRoadInfo) b.distance.CompareTo(a.distance))
               hqa.distanceLongest = hriList(0)
               hriList.Sort(Function(a As ClassHistoryRoadInfo, b As ClassHistoryRoadInfo) b.duration.CompareTo(a.duration))
               hqa.timeLongest = hriList(0)
               hriList.Sort(Function(a As ClassHistoryRoadInfo, b As ClassHistoryRoadInfo) a.distance.CompareTo(b.distance))
               hqa.distanceLeast = hriList(0)
               hriList.Sort(Function(a As ClassHistoryRoadInfo, b As ClassHistoryRoadInfo) a.duration.CompareTo(b.duration))
               hqa.timeLeast = hriList(0)
               If Not hriListNotbest Is Nothing And hriListNotbest.Count > 0 Then
                  hqa.advise = hriListNotbest(0)
               Else
                  ' With distances 80 and 100 the average is 90; after the ascending sort,
                  ' GetNearestHistoryRoadInfoByDuration returns the 80 row, the last one below the
                  ' average.
                  Dim avg As Double = hriList.Select(Function(hr As ClassHistoryRoadInfo) hr.distance).Average()
                  hriList.Sort(Function(a As ClassHistoryRoadInfo, b As ClassHistoryRoadInfo) a.distance.CompareTo(b.distance))
                  hqa.advise = GetNearestHistoryRoadInfoByDuration(avg, hriList)
               End If
               Return hqa
            End If
         End If
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetBestRoad")
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Expects hriList sorted by ascending distance and compares distance with avgDuration. Returns
   ''' the first row below the value whose successor is above it, else the last row if it is below,
   ''' else the only row of a one-row list, else Nothing, as when a row's distance equals the value
   ''' exactly.
   ''' </summary>
   Private Function GetNearestHistoryRoadInfoByDuration(ByVal avgDuration As Double, ByVal hriList As List(Of ClassHistoryRoadInfo)) As ClassHistoryRoadInfo
      Dim i As Integer = 0
      Do While i < hriList.Count - 1
         If hriList(i).distance < avgDuration And hriList(i + 1).distance > avgDuration Then
            Return hriList(i)
         End If
         i += 1
      Loop
      If hriList(hriList.Count - 1).distance < avgDuration Then
         Return hriList(hriList.Count - 1)
      ElseIf hriList.Count = 1 Then
         Return hriList(0)
      End If
      Return Nothing
   End Function
#Region "ambe壳"
#Region "ambe字节与wave之间相互转化"
   ''' <summary>
   ''' Encodes PCM WAV data frame by frame through interface_encoder. headLen bytes are skipped as
   ''' the header; 58 matches GenerateWaveHead, while a 44-byte header needs headLen 44. Each
   ''' 320-byte frame yields 48 bytes and a trailing partial frame is dropped: 58 + 6400 file bytes
   ''' give 20 frames and 960 bytes. A file shorter than headLen, or a native failure, is logged and
   ''' gives Nothing.
   ''' </summary>
   Public Function BatchEncodeWav2AMBE(ByVal inputFile As String, Optional ByVal headLen As Integer = 58) As Byte()
      Try
         Const A As Short = 320 '每帧回传的记录长度
         Const B As Short = 48 '每帧编码后的采样长度
         Dim pcm1(A - 1) As Byte '编码前数据，每帧编码前48采样转半字采样
         interface_initial()
         Dim wavArray() As Byte = My.Computer.FileSystem.ReadAllBytes(inputFile)
         Dim startArr As Integer = headLen
         Dim detectByte(wavArray.Length - startArr - 1) As Byte
         Array.Copy(wavArray, startArr, detectByte, 0, detectByte.Length)
         Dim AmrTotalNum As Long = detectByte.Length \ A                    '总共多帧
         Dim ie As Integer = 0
         Dim i2 As Integer = 0
         Dim AllDate(-1) As Byte
         Do While ie < AmrTotalNum
            Dim pcm2(B - 1) As Byte
            ' Swaps the two bytes of each 16-bit sample, so the encoder is fed the opposite byte
            ' order to the file's; BatchDecodeAMBE2Wav swaps them back after decoding.
            For i2 = 0 To A - 1 Step 2
               pcm1(i2) = detectByte(ie * A + i2 + 1)
               pcm1(i2 + 1) = detectByte(ie * A + i2)
            Next
            interface_encoder(pcm1, pcm2)
            Dim cc As Integer = AllDate.Length
            Array.Resize(AllDate, AllDate.Length + pcm2.Length)
            Array.Copy(pcm2, 0, AllDate, cc, pcm2.Length)
            ie += 1
         Loop
         Return AllDate
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchEncodeWav2AMBE")
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Keeps the 6 bytes at offsets 24–29 of each 48-byte encoded frame, so 960 bytes become 120;
   ''' EnscapeAMBEPacketBasic puts 6 bytes back at offset 24 of a fixed 48-byte frame. A trailing
   ''' partial frame is dropped and Nothing gives Nothing. Here A is used as the offset and B as the
   ''' byte count.
   ''' </summary>
   Public Function BatchAMBECompact(ByVal inputArr() As Byte) As Byte()
      If inputArr Is Nothing Then Return Nothing
      Const A As Short = 24 '每帧回传的记录长度
      Const B As Short = 6 '每帧编码后的采样长度
      Dim AmrTotalNum As Long = inputArr.Length \ 48                    '总共多帧
      Dim i2 As Integer = 0
      Dim AllDate(-1) As Byte
      Do While i2 < AmrTotalNum
         Dim pcm2(48 - 1) As Byte
         Array.Copy(inputArr, i2 * 48, pcm2, 0, pcm2.Length)
         Dim cc As Integer = AllDate.Length
         Array.Resize(AllDate, AllDate.Length + B)
         Array.Copy(pcm2, A, AllDate, cc, B)
         i2 += 1
      Loop
      Return AllDate
   End Function
   ''' <summary>
   ''' Reads the whole file and decodes it with the byte-array overload; exceptions reach the
   ''' caller.
   ''' </summary>
   Public Function BatchDecodeAMBE2Wav(ByVal inputFile As String) As Byte()
      Dim inputArr() As Byte = My.Computer.FileSystem.ReadAllBytes(inputFile)
      Return BatchDecodeAMBE2Wav(inputArr)
   End Function
   ''' <summary>
   ''' Turns compact 6-byte units into a WAV byte array: EnscapeAMBEPacket expands each unit to a
   ''' 48-byte frame, interface_decoder turns each frame into 320 bytes of PCM, the byte pairs are
   ''' swapped back, and a 44-byte header from GenerateWaveHead44 is prepended. 120 input bytes make
   ''' 20 frames, 6400 PCM bytes and a 6444-byte result. Errors are rethrown, not logged.
   ''' </summary>
   Public Function BatchDecodeAMBE2Wav(ByVal inputBytes() As Byte) As Byte()
      Try
         Const A As Short = 320 '每帧回传的记录长度
         Const B As Short = 48 '每帧编码后的采样长度

         Dim pcmByteDecode(B - 1) As Byte
         Dim pcm3(A - 1) As Byte
         interface_initial()
         inputBytes = EnscapeAMBEPacket(inputBytes)
         ' The frame count is taken after expansion, so it equals the number of whole 6-byte units
         ' in the original input.
         Dim AmrTotalNum As Long = inputBytes.Length \ B                    '总共多帧
         Dim ie As Integer = 0
         Dim i2 As Integer = 0
         Dim AllDate(-1) As Byte
         For ie = 0 To AmrTotalNum - 1
            For i2 = 0 To B - 1
               pcmByteDecode(i2) = inputBytes(ie * B + i2)
            Next
            ' A fresh output buffer is made for every frame, while the input buffer pcmByteDecode
            ' is refilled in place.
            Dim pcm4(A - 1) As Byte
            interface_decoder(pcmByteDecode, pcm4)
            For i2 = 0 To A - 1 Step 2
               pcm3(i2) = pcm4(i2 + 1)
               pcm3(i2 + 1) = pcm4(i2)
            Next
            Dim cc As Integer = AllDate.Length
            Array.Resize(AllDate, AllDate.Length + pcm3.Length)
            Array.Copy(pcm3, 0, AllDate, cc, pcm3.Length)
         Next
         Dim waveAllArr(-1) As Byte
         Dim headArr() As Byte = GenerateWaveHead44(AllDate.Length)
         Array.Resize(waveAllArr, headArr.Length + AllDate.Length)
         ie = 0
         Array.Copy(headArr, 0, waveAllArr, ie, headArr.Length)
         ie += headArr.Length
         Array.Copy(AllDate, 0, waveAllArr, ie, AllDate.Length)

         Return waveAllArr
      Catch ex As Exception
         Throw ex
      End Try
   End Function
   ''' <summary>
   ''' Builds a 58-byte WAV header for wavLen bytes of 8000 Hz mono 16-bit PCM: a RIFF size of
   ''' wavLen + 50, an 18-byte fmt chunk, a fact chunk and the data chunk. Its length matches the
   ''' default headLen of BatchEncodeWav2AMBE.
   ''' </summary>
   Public Function GenerateWaveHead(ByVal wavLen As Integer) As Byte()
      Dim BB(58 - 1) As Byte
      Dim rr As Integer = 0
      Dim s As String = "RIFF"
      Dim srcByte() As Byte = Text.Encoding.ASCII.GetBytes(s)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length

      Dim int32 As Integer = wavLen + 58 - 8
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      'WAVEfmt 
      srcByte = Text.Encoding.ASCII.GetBytes("WAVEfmt ")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length

      ' 18 is the fmt chunk size: format, channels, rate, byte rate and block align take 14 bytes,
      ' and the four bytes written last supply the bits-per-sample and extra-size fields.
      int32 = 18
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      Dim int16 As Short = 1
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int16 = 1
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      ' The byte rate of 16000 is 8000 samples per second times 2 bytes per mono 16-bit sample,
      ' and the block align of 2 is one such sample.
      int32 = 8000
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int32 = 16000
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int16 = 2
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      ' Written as a four-byte integer, 16 fills the two-byte bits-per-sample field with 16 and
      ' the two-byte extra-size field with 0, completing the 18-byte fmt chunk.
      int32 = 16
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      'fact
      srcByte = Text.Encoding.ASCII.GetBytes("fact")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      ' The eight bytes after "fact" are copied in as the hex string gives them, bringing the
      ' offset to 50 before the data chunk.
      srcByte = ModulePacket.ConvertHexStringToArray1("0400000000530700")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      'data
      srcByte = Text.Encoding.ASCII.GetBytes("data")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int32 = wavLen
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      Return BB
   End Function
   ''' <summary>
   ''' Canonical 44-byte WAV header for wavLen bytes of 8000 Hz mono 16-bit PCM, with a 16-byte fmt
   ''' chunk and no fact chunk; the RIFF size is wavLen + 36. BatchDecodeAMBE2Wav uses this one.
   ''' </summary>
   Public Function GenerateWaveHead44(ByVal wavLen As Integer) As Byte()
      Dim BB(44 - 1) As Byte
      Dim rr As Integer = 0
      Dim s As String = "RIFF"
      Dim srcByte() As Byte = Text.Encoding.ASCII.GetBytes(s)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length

      Dim int32 As Integer = wavLen + BB.Length - 8
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      'WAVEfmt 
      srcByte = Text.Encoding.ASCII.GetBytes("WAVEfmt ")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length

      int32 = 16
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      Dim int16 As Short = 1
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int16 = 1
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int32 = 8000
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int32 = 16000
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int16 = 2
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int16 = 16
      srcByte = BitConverter.GetBytes(int16)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      'data
      srcByte = Text.Encoding.ASCII.GetBytes("data")
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      int32 = wavLen
      srcByte = BitConverter.GetBytes(int32)
      Array.Copy(srcByte, 0, BB, rr, srcByte.Length)
      rr += srcByte.Length
      Return BB
   End Function

#Region "转化操作"
   ''' <summary>
   ''' Expands each whole 6-byte unit of ambeByte into a 48-byte frame with EnscapeAMBEPacketBasic,
   ''' so the output is eight times the input rounded down to units; 14 input bytes give 2 units and
   ''' 96 output bytes.
   ''' </summary>
   Public Function EnscapeAMBEPacket(ByVal ambeByte() As Byte) As Byte()
      Dim allByte(-1) As Byte
      Dim iiirt As Integer = 0
      Dim packetTotalNum As Integer = ambeByte.Length \ 6
      Do While iiirt < packetTotalNum
         Dim singleByte(6 - 1) As Byte
         Array.Copy(ambeByte, iiirt * 6, singleByte, 0, singleByte.Length)
         Dim singleByte1() As Byte = EnscapeAMBEPacketBasic(singleByte)
         Dim lastLen As Integer = allByte.Length
         Array.Resize(allByte, allByte.Length + singleByte1.Length)
         Array.Copy(singleByte1, 0, allByte, lastLen, singleByte1.Length)
         iiirt += 1
      Loop
      Return allByte
   End Function
   ''' <summary>
   ''' Returns a new 48-byte frame built from a fixed template, with the input copied in from offset
   ''' 24 (startIndex) over as many template bytes as it holds; srcbyte is another name for the same
   ''' array. Input longer than 24 bytes makes Array.Copy throw ArgumentException.
   ''' </summary>
   Public Function EnscapeAMBEPacketBasic(ByVal ambeByte() As Byte) As Byte()
      Const startIndex As Integer = 1 * 24
      Dim aa(48 - 1) As Byte
      aa(0) = &H13
      aa(1) = &HEC
      aa(2) = 0
      aa(3) = 0
      aa(4) = &H90
      aa(5) = &H30
      aa(6) = 0
      aa(7) = 0
      aa(8) = 0
      aa(9) = 0
      aa(10) = 0
      aa(11) = 0

      aa(12) = &H43
      aa(13) = &H30
      aa(14) = 0
      aa(15) = 0
      aa(16) = 0
      aa(17) = 0
      aa(18) = 0
      aa(19) = 0
      aa(20) = 0
      aa(21) = &HFF
      aa(22) = &H80
      aa(23) = 0

      aa(24) = &H8E
      aa(25) = &H8C
      aa(26) = &H4F
      aa(27) = &HFF
      aa(28) = &HC
      aa(29) = &HBD
      aa(30) = 0
      aa(31) = 0
      aa(32) = 0
      aa(33) = 0
      aa(34) = 0
      aa(35) = 0
      aa(36) = 0
      aa(37) = 0
      aa(38) = 0
      aa(39) = 0
      aa(40) = 0
      aa(41) = 0
      aa(42) = 0
      aa(43) = 0
      aa(44) = 0
      aa(45) = 0
      aa(46) = 0
      aa(47) = 0
      Dim srcbyte() As Byte = aa
      Dim srcStart As Integer = startIndex
      Array.Copy(ambeByte, 0, srcbyte, srcStart, ambeByte.Length)
      Return srcbyte
   End Function
#End Region
#End Region
#End Region
   ''' <summary>
   ''' Encrypts plainText with AES using the given key and IV and the Aes.Create defaults of CBC
   ''' mode and PKCS7 padding; the text is written through StreamWriter's default UTF-8 encoding.
   ''' Nothing or empty arguments throw ArgumentNullException, and a key of invalid length throws
   ''' from the Key setter.
   ''' </summary>
   Public Function encryptStringToBytes_AES(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()
      If plainText Is Nothing OrElse plainText.Length <= 0 Then
         Throw New ArgumentNullException("plainText")
      End If
      If Key Is Nothing OrElse Key.Length <= 0 Then
         Throw New ArgumentNullException("Key")
      End If
      If IV Is Nothing OrElse IV.Length <= 0 Then
         Throw New ArgumentNullException("IV")
      End If
      Dim msEncrypt As MemoryStream = Nothing
      Dim csEncrypt As CryptoStream = Nothing
      Dim swEncrypt As StreamWriter = Nothing
      Dim aesAlg As Aes = Nothing
      Try
         aesAlg = Aes.Create()
         aesAlg.Key = Key
         aesAlg.IV = IV
         Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
         msEncrypt = New MemoryStream()
         csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
         swEncrypt = New StreamWriter(csEncrypt)
         swEncrypt.Write(plainText)
      Finally
         ' Closing the writer and then the CryptoStream flushes the final padded block into
         ' msEncrypt; reading the array before these closes would leave that block out.
         If Not swEncrypt Is Nothing Then
            swEncrypt.Close()
         End If
         If Not csEncrypt Is Nothing Then
            csEncrypt.Close()
         End If
         If Not msEncrypt Is Nothing Then
            msEncrypt.Close()
         End If
         If Not aesAlg Is Nothing Then
            aesAlg.Clear()
         End If
      End Try
      ' MemoryStream.ToArray still works after Close, so the ciphertext is read here, after
      ' Finally has closed every stream.
      Return msEncrypt.ToArray()
   End Function
   ''' <summary>
   ''' Reverses encryptStringToBytes_AES with the same key and IV, reading the plaintext back
   ''' through a StreamReader. The same argument checks apply, and decryption errors reach the
   ''' caller because there is no Catch.
   ''' </summary>
   Public Function decryptStringFromBytes_AES(ByVal cipherText() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
      If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
         Throw New ArgumentNullException("cipherText")
      End If
      If Key Is Nothing OrElse Key.Length <= 0 Then
         Throw New ArgumentNullException("Key")
      End If
      If IV Is Nothing OrElse IV.Length <= 0 Then
         Throw New ArgumentNullException("IV")
      End If
      Dim msDecrypt As MemoryStream = Nothing
      Dim csDecrypt As CryptoStream = Nothing
      Dim srDecrypt As StreamReader = Nothing
      Dim aesAlg As Aes = Nothing
      Dim plaintext As String = Nothing
      Try
         aesAlg = Aes.Create()
         aesAlg.Key = Key
         aesAlg.IV = IV
         Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
         msDecrypt = New MemoryStream(cipherText)
         csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
         srDecrypt = New StreamReader(csDecrypt)
         plaintext = srDecrypt.ReadToEnd()
      Finally
         If Not srDecrypt Is Nothing Then
            srDecrypt.Close()
         End If
         If Not csDecrypt Is Nothing Then
            csDecrypt.Close()
         End If
         If Not msDecrypt Is Nothing Then
            msDecrypt.Close()
         End If
         If Not aesAlg Is Nothing Then
            aesAlg.Clear()
         End If
      End Try
      Return plaintext
   End Function
   '从详细地址中地取区域之后的内容
   Public Function GetCompactAddr(ByVal addr As String, ByVal regionName As String) As String
      ' Returns the text after the last occurrence of regionName: addr "ABCxyzDEF" with regionName
      ' "xyz" gives "DEF". When regionName does not occur, addr comes back whole; an empty addr
      ' gives an empty string.
      If addr.Length > 0 Then
         Dim i As Integer = addr.LastIndexOf(regionName)
         If i >= 0 Then
            Return Microsoft.VisualBasic.Right(addr, addr.Length - i - regionName.Length)
         Else
            Return addr
         End If
      Else
         Return ""
      End If
   End Function
   ''' <summary>
   ''' Copies each readable property of fromA to the property of the same name on toB via
   ''' reflection, whatever the two declaring types are. The first failure, such as a read-only
   ''' target or a type mismatch, is logged and stops the remaining copies, leaving toB partly
   ''' updated.
   ''' </summary>
   Public Sub CopyClassValue(ByVal fromA As Object, ByVal toB As Object)
      Try
         Dim pifs() As System.Reflection.PropertyInfo = fromA.GetType.GetProperties
         For Each pifA As System.Reflection.PropertyInfo In pifs
            For Each pifB As System.Reflection.PropertyInfo In toB.GetType.GetProperties
               If pifB.Name = pifA.Name Then
                  pifB.SetValue(toB, pifA.GetValue(fromA, Nothing), Nothing)
               End If
            Next
         Next
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "CopyClassValue")
      End Try
   End Sub

   ''' <summary>
   ''' 获取道路安全的道路名字语句，格式为'',''方式
   ''' </summary>
   ''' <param name="roadNames"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetSQLStatementsSplitWithComma(ByVal roadNames As String) As String
      ' Turns "a,b'c," into "'a','b''c'", a quoted list for a SQL IN clause: one leading and one
      ' trailing comma are removed, empty items dropped and single quotes doubled. Items are not
      ' trimmed one by one, so "a, b" gives "'a',' b'". Empty input gives an empty string.
      roadNames = Trim(roadNames)
      If roadNames.EndsWith(",") Then
         roadNames = Mid(roadNames, 1, roadNames.Length - 1)
      End If
      If roadNames.StartsWith(",") Then
         roadNames = Mid(roadNames, 2, roadNames.Length - 1)
      End If
      roadNames = Trim(roadNames)
      Dim sb As New Text.StringBuilder
      If roadNames.Length > 0 Then
         Dim resultStrArr() As String = roadNames.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
         If resultStrArr.Length > 0 Then
            For Each k As String In resultStrArr
               sb.AppendFormat("'{0}',", k.Replace("'", "''"))
            Next
            Dim r As String = sb.ToString()
            If r.EndsWith(",") Then
               r = Mid(r, 1, r.Length - 1)
            End If
            Return r
         End If
      End If
      Return ""
   End Function

   ''' <summary>
   ''' Builds an OR chain of LIKE tests on fieldName: "a,b" with field "name" gives " name like
   ''' '%a%' or name like '%b%' ", trailing space kept. fieldName is inserted as given, and single
   ''' quotes in each item are doubled.
   ''' </summary>
   Public Function GetSQLStatementsSplitWithCommaLike(ByVal roadNames As String, ByVal fieldName As String) As String
      roadNames = Trim(roadNames)
      If roadNames.EndsWith(",") Then
         roadNames = Mid(roadNames, 1, roadNames.Length - 1)
      End If
      If roadNames.StartsWith(",") Then
         roadNames = Mid(roadNames, 2, roadNames.Length - 1)
      End If
      roadNames = Trim(roadNames)
      Dim sb As New Text.StringBuilder
      If roadNames.Length > 0 Then
         Dim resultStrArr() As String = roadNames.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
         If resultStrArr.Length > 0 Then
            For Each k As String In resultStrArr
               sb.AppendFormat(" {0} like '%{1}%' or", fieldName, k.Replace("'", "''"))
            Next
            Dim r As String = sb.ToString()
            If r.EndsWith("or") Then
               r = Mid(r, 1, r.Length - 2)
            End If
            Return r
         End If
      End If
      Return ""
   End Function

   ''' <summary>
   ''' Returns a value from 0 to Integer.MaxValue - 1 from a new Random instance made on each call.
   ''' </summary>
   Public Function GetRandomInt() As Integer
      Dim rm As New Random
      Return rm.Next(Integer.MaxValue)
   End Function

   ''' <summary>
   ''' Draws four bytes from RNGCryptoServiceProvider, reads them as a UInt32 and takes the
   ''' remainder by maxValue, giving 0 to maxValue - 1; maxValue must be positive, since 0 divides
   ''' by zero.
   ''' </summary>
   Private Function GetSecureRandomNext(ByVal maxValue As Integer) As Integer
      Dim buf(3) As Byte
      Using rng As New RNGCryptoServiceProvider
         rng.GetBytes(buf)
      End Using
      Return CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(maxValue))
   End Function

   ''' <summary>
   ''' 生成随机字符串
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GenerateRandomString(ByVal pwdLen As Integer) As String
      ' Builds pwdLen characters; each first picks one of three classes with equal chance, then a
      ' lowercase letter, an uppercase letter or a digit from 1 to 9, because the digit offset
      ' runs 0–8 from "1". A pwdLen of 0 or less gives an empty string.
      Dim i As Integer = 0
      Dim sb As New Text.StringBuilder
      Do While i < pwdLen
         Dim start As Integer = 1
         Dim ss As Integer = GetSecureRandomNext(3) + start
         Dim endInt As Integer
         Select Case ss
            Case 1
               endInt = GetSecureRandomNext(26) + Asc("a")
            Case 2
               endInt = GetSecureRandomNext(26) + Asc("A")
            Case 3
               endInt = GetSecureRandomNext(9) + Asc("1")
         End Select
         sb.Append(Chr(endInt))
         i += 1
      Loop
      Return sb.ToString
   End Function

#Region "工作状态分析"
   ''' <summary>
   ''' Derives the run state from ignition and speed: 点火 with a speed above 5 gives 行驶, 点火 at 5 or
   ''' below gives 怠速, and 熄火, 否 and 未知 give 停车, which is also the result for any other value.
   ''' </summary>
   Public Function GetCurrentWorkState(ByVal sm As ClassSendMsg) As EnumCarRunState
      Dim workState As EnumCarRunState = EnumCarRunState.停车
      Dim isPowerOn As EnumIsPowerOn = sm.IsPowerOn
      Select Case isPowerOn
         Case EnumIsPowerOn.熄火
            workState = EnumCarRunState.停车
         Case EnumIsPowerOn.点火
            If sm.MyRecSpeed > 5 Then
               workState = EnumCarRunState.行驶
            Else
               workState = EnumCarRunState.怠速
            End If
         Case EnumIsPowerOn.否
            workState = EnumCarRunState.停车
         Case EnumIsPowerOn.未知
            workState = EnumCarRunState.停车
      End Select
      Return workState
   End Function
#End Region

#Region "20140601"
   ''' <summary>
   ''' 将逗号分隔的字符串转化为整数的列表
   ''' </summary>
   ''' <param name="intString"></param>
   ''' <returns>整数列表</returns>
   ''' <remarks></remarks>
   Public Function ConvertStringSplitWithDouHao2ListOfInteger(ByVal intString As String) As List(Of Integer)
      ' Splits on commas, drops empty items and converts each with VB's implicit conversion, so
      ' "1,,2, 3" gives {1,2,3}; a non-numeric item throws InvalidCastException to the caller.
      Dim strArray() As String = {","}
      Dim intArrayList As List(Of String) = intString.Split(strArray, StringSplitOptions.RemoveEmptyEntries).ToList
      Dim intList As New List(Of Integer)
      For Each strValue As String In intArrayList
         intList.Add(strValue)
      Next
      Return intList
   End Function

   ''' <summary>
   ''' 将逗号分隔的字符串转化为byte数组
   ''' </summary>
   ''' <param name="intString"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function ConvertStringSplitWithDouHao2ArrOfByte(ByVal intString As String) As Byte()
      ' Byte version of the list conversion above; an item outside 0–255 throws OverflowException
      ' to the caller.
      Dim strArray() As String = {","}
      Dim intArrayList As List(Of String) = intString.Split(strArray, StringSplitOptions.RemoveEmptyEntries).ToList
      Dim intList As New List(Of Byte)
      For Each strValue As String In intArrayList
         intList.Add(strValue)
      Next
      Return intList.ToArray
   End Function

#End Region

#Region "根据某个序列计算求均值，实现去峰取值"
   ''' <summary>
   ''' Finds runs where srcArr stays near one level: a window of continueInt values at i is accepted
   ''' when each lies within pRate, as a fraction, of the window average, and the run is extended
   ''' with FindNextNotInAvg using that same average. Each run comes back as a copied array and
   ''' scanning resumes after it. {10,11,10,30,10} with window 2 and pRate 0.2 gives one run
   ''' {10,11,10}.
   ''' </summary>
   Public Function GetAvgListInArray(ByVal srcArr() As Integer, ByVal continueInt As Integer, ByVal pRate As Decimal) As List(Of Integer())
      Dim avgListInt As New List(Of Integer())
      Try
         Dim i As Integer = 0
         Do While i <= srcArr.Count - 1
            If i + continueInt > srcArr.Count Then
               Exit Do
            End If
            Dim tmp(continueInt - 1) As Integer
            Array.Copy(srcArr, i, tmp, 0, tmp.Length)

            Dim avg As Decimal = tmp.Average
            ' The empty branch skips zero-average windows, because the deviation tests divide by
            ' the average.
            If avg = 0 Then
            ElseIf IsAllNumInAvg(tmp, pRate, avg) = True Then
               Dim n As Integer = FindNextNotInAvg(srcArr, i, avg, pRate)
               Array.Resize(tmp, n - i + 1)
               ' When the run reaches the end, FindNextNotInAvg returns srcArr.Length and n - i +
               ' 1 exceeds the items left; this shrinks the copy to n - i, e.g. i 0 and n 5 on
               ' five items gives 5.
               If tmp.Length > srcArr.Length - i Then
                  Array.Resize(tmp, n - i)
               End If
               Array.Copy(srcArr, i, tmp, 0, tmp.Length)
               avgListInt.Add(tmp)
               ' i jumps to the run's last index and the increment below moves past it, so runs
               ' never overlap.
               i = n
            End If
            i += 1
         Loop
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "")
      End Try
      Return avgListInt
   End Function
   ''' <summary>
   ''' Starting after i, returns the index just before the first value deviating from avg by more
   ''' than pRate as a fraction, or srcArr.Length when none does; avg must not be 0.
   ''' </summary>
   Public Function FindNextNotInAvg(ByVal srcArr() As Integer, ByVal i As Integer, ByVal avg As Decimal, ByVal pRate As Decimal) As Integer
      Dim nn As Integer = i + 1
      Do While nn < srcArr.Length
         If Math.Abs(srcArr(nn) - avg) / avg > pRate Then
            Return nn - 1
         End If
         nn += 1
      Loop
      Return nn
   End Function
   ''' <summary>
   ''' True when each element lies within pRate × avgValue of avgValue; for avgValue 10 and pRate
   ''' 0.2 the band is 8 to 12 inclusive.
   ''' </summary>
   Public Function IsAllNumInAvg(ByVal tmp() As Integer, ByVal pRate As Decimal, ByVal avgValue As Decimal) As Boolean
      Dim i As Integer = 0
      Do While i <= tmp.Count - 1
         If Math.Abs(tmp(i) - avgValue) / avgValue > pRate Then
            Return False
         End If
         i += 1
      Loop
      Return True
   End Function

#End Region

#Region "求连续平均数"
   ''' <summary>
   ''' Same run detection as the Integer overload, applied to MyRecSpeed; each run is an array of
   ''' the same ClassSendMsg objects, not copies of them.
   ''' </summary>
   Public Function GetAvgListInArray(ByVal srcArr() As ClassSendMsg, ByVal continueInt As Integer, ByVal pRate As Decimal) As List(Of ClassSendMsg())
      Dim avgListInt As New List(Of ClassSendMsg())
      Try
         Dim i As Integer = 0
         Do While i <= srcArr.Count - 1
            If i + continueInt > srcArr.Count Then
               Exit Do
            End If
            Dim tmp(continueInt - 1) As ClassSendMsg
            Array.Copy(srcArr, i, tmp, 0, tmp.Length)
            Dim avg As Decimal = tmp.Average(Function(sm As ClassSendMsg) sm.MyRecSpeed)
            If avg = 0 Then
            ElseIf IsAllNumInAvg(tmp, pRate, avg) = True Then
               Dim n As Integer = FindNextNotInAvg(srcArr, i, avg, pRate)
               Array.Resize(tmp, n - i + 1)
               If tmp.Length > srcArr.Length - i Then
                  Array.Resize(tmp, n - i)
               End If
               Array.Copy(srcArr, i, tmp, 0, tmp.Length)
               avgListInt.Add(tmp)
               i = n
            End If
            i += 1
         Loop
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAvgListInArray_ ClassSendMsg")
      End Try
      Return avgListInt
   End Function
   ''' <summary>
   ''' MyRecSpeed counterparts of the Integer helpers, with the same return values and the same need
   ''' for a non-zero average.
   ''' </summary>
   Public Function FindNextNotInAvg(ByVal srcArr() As ClassSendMsg, ByVal i As Integer, ByVal avg As Decimal, ByVal pRate As Decimal) As Integer
      Dim nn As Integer = i + 1
      Do While nn < srcArr.Length
         If Math.Abs(srcArr(nn).MyRecSpeed - avg) / avg > pRate Then
            Return nn - 1
         End If
         nn += 1
      Loop
      Return nn
   End Function
   Public Function IsAllNumInAvg(ByVal tmp() As ClassSendMsg, ByVal pRate As Decimal, ByVal avgValue As Decimal) As Boolean
      Dim i As Integer = 0
      Do While i <= tmp.Count - 1
         If Math.Abs(tmp(i).MyRecSpeed - avgValue) / avgValue > pRate Then
            Return False
         End If
         i += 1
      Loop
      Return True
   End Function
#End Region
#Region "油量数据"
   ''' <summary>
   ''' Run detection on the weight field, with the same windowing, extension and zero-average skip
   ''' as GetAvgListInArray.
   ''' </summary>
   Public Function GetAvgListInArrayWeight(ByVal srcArr() As ClassSendMsg, ByVal continueInt As Integer, ByVal pRate As Decimal) As List(Of ClassSendMsg())
      Dim avgListInt As New List(Of ClassSendMsg())
      Try
         Dim i As Integer = 0
         Do While i <= srcArr.Count - 1
            If i + continueInt > srcArr.Count Then
               Exit Do
            End If
            Dim tmp(continueInt - 1) As ClassSendMsg
            Array.Copy(srcArr, i, tmp, 0, tmp.Length)
            Dim avg As Decimal = tmp.Average(Function(sm As ClassSendMsg) sm.weight)
            If avg = 0 Then
            ElseIf IsAllNumInAvgWeight(tmp, pRate, avg) = True Then
               Dim n As Integer = FindNextNotInAvgWeight(srcArr, i, avg, pRate)
               Array.Resize(tmp, n - i + 1)
               If tmp.Length > srcArr.Length - i Then
                  Array.Resize(tmp, n - i)
               End If
               Array.Copy(srcArr, i, tmp, 0, tmp.Length)
               avgListInt.Add(tmp)
               i = n
            End If
            i += 1
         Loop
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAvgListInArray_ ClassSendMsg")
      End Try
      Return avgListInt
   End Function
   ''' <summary>
   ''' weight counterparts of FindNextNotInAvg and IsAllNumInAvg.
   ''' </summary>
   Public Function FindNextNotInAvgWeight(ByVal srcArr() As ClassSendMsg, ByVal i As Integer, ByVal avg As Decimal, ByVal pRate As Decimal) As Integer
      Dim nn As Integer = i + 1
      Do While nn < srcArr.Length
         If Math.Abs(srcArr(nn).weight - avg) / avg > pRate Then
            Return nn - 1
         End If
         nn += 1
      Loop
      Return nn
   End Function
   Public Function IsAllNumInAvgWeight(ByVal tmp() As ClassSendMsg, ByVal pRate As Decimal, ByVal avgValue As Decimal) As Boolean
      Dim i As Integer = 0
      Do While i <= tmp.Count - 1
         If Math.Abs(tmp(i).weight - avgValue) / avgValue > pRate Then
            Return False
         End If
         i += 1
      Loop
      Return True
   End Function
#End Region

#Region "油量数据 弃用"

   ''' <summary>
   ''' Run detection on Oil, otherwise the same as GetAvgListInArrayWeight.
   ''' </summary>
   Public Function GetAvgListInArrayOil(ByVal srcArr() As ClassSendMsg, ByVal continueInt As Integer, ByVal pRate As Decimal) As List(Of ClassSendMsg())
      Dim avgListInt As New List(Of ClassSendMsg())
      Try
         Dim i As Integer = 0
         Do While i <= srcArr.Count - 1
            If i + continueInt > srcArr.Count Then
               Exit Do
            End If
            Dim tmp(continueInt - 1) As ClassSendMsg
            Array.Copy(srcArr, i, tmp, 0, tmp.Length)
            Dim avg As Decimal = tmp.Average(Function(sm As ClassSendMsg) sm.Oil)
            If avg = 0 Then
            ElseIf IsAllNumInAvgOil(tmp, pRate, avg) = True Then
               Dim n As Integer = FindNextNotInAvgOil(srcArr, i, avg, pRate)
               Array.Resize(tmp, n - i + 1)
               If tmp.Length > srcArr.Length - i Then
                  Array.Resize(tmp, n - i)
               End If
               Array.Copy(srcArr, i, tmp, 0, tmp.Length)
               avgListInt.Add(tmp)
               i = n
            End If
            i += 1
         Loop
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAvgListInArrayOil ClassSendMsg")
      End Try
      Return avgListInt
   End Function
   ''' <summary>
   ''' Oil counterparts of FindNextNotInAvg and IsAllNumInAvg.
   ''' </summary>
   Public Function FindNextNotInAvgOil(ByVal srcArr() As ClassSendMsg, ByVal i As Integer, ByVal avg As Decimal, ByVal pRate As Decimal) As Integer
      Dim nn As Integer = i + 1
      Do While nn < srcArr.Length
         If Math.Abs(srcArr(nn).Oil - avg) / avg > pRate Then
            Return nn - 1
         End If
         nn += 1
      Loop
      Return nn
   End Function
   Public Function IsAllNumInAvgOil(ByVal tmp() As ClassSendMsg, ByVal pRate As Decimal, ByVal avgValue As Decimal) As Boolean
      Dim i As Integer = 0
      Do While i <= tmp.Count - 1
         If Math.Abs(tmp(i).Oil - avgValue) / avgValue > pRate Then
            Return False
         End If
         i += 1
      Loop
      Return True
   End Function


#End Region


#Region "20150324详细地址"
   ''' <summary>
   ''' Looks up a stored address for a point through addrManager.GetAddrInRect, passing jd along; a
   ''' zero longitude or latitude, no match or an exception all give an empty string. Callers retry
   ''' with jd 1, then 10, then 50 until a non-empty address comes back.
   ''' </summary>
   Private Function GetAddrByDistance(ByVal addrManager As ClassAddrManager, ByVal lng As Decimal, ByVal lat As Decimal, ByVal myConn As SqlClient.SqlConnection, Optional ByVal jd As Integer = 10) As String
      Try
         If lng = 0 Or lat = 0 Then
            Return ""
         End If
         Dim addr As ClassAddr = addrManager.GetAddrInRect(lng, lat, myConn, jd)
         If Not addr Is Nothing Then
            Return addr.Addr
         End If
         Return ""
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddrByDistance")
      End Try
      Return ""
   End Function

#Region "报警"
   ''' <summary>
   ''' Fills addr of each alert over one connection opened for the whole list; the returned list
   ''' holds the same objects, now updated. On a failure, such as the connection not opening, the
   ''' original list is returned, and records already processed keep their new addresses.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassAlertMsg), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassAlertMsg)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassAlertMsg)
            For Each sm As ClassAlertMsg In sendMsglist
               ' jd grows from 1 to 10 to 50 only while the lookup stays empty, so the smallest
               ' value that finds an address decides it.
               tmpAddr = GetAddrByDistance(addrManager, sm.Longtitude, sm.Latitude, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.Longtitude, sm.Latitude, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.Longtitude, sm.Latitude, myConn, 50)
               End If
               sm.addr = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
#End Region
#Region "jiankong"
   ''' <summary>
   ''' Fills loadSite and unLoadSite from the load and unload coordinates, each with the same
   ''' 1/10/50 escalation.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassTransLog), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassTransLog)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassTransLog)
            For Each sm As ClassTransLog In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.loadLng, sm.loadLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.loadLng, sm.loadLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.loadLng, sm.loadLat, myConn, 50)
               End If
               sm.loadSite = tmpAddr
               tmpAddr = GetAddrByDistance(addrManager, sm.unloadLng, sm.unloadLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.unloadLng, sm.unloadLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.unloadLng, sm.unloadLat, myConn, 50)
               End If
               sm.unLoadSite = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
   ''' <summary>
   ''' 根据区域信息，获取位置名称
   ''' </summary>
   ''' <param name="sendMsglist"></param>
   ''' <param name="zoneList">区域信息列表</param>
   ''' <param name="addrManager">数据库操纵类</param>
   ''' <param name="myConn">数据库连接</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetAddrFromZone(ByVal sendMsglist As List(Of ClassTransLogDetails), ByVal zoneList As List(Of MMLine), ByVal addrManager As ClassAddrManager, ByVal myConn As SqlClient.SqlConnection) As List(Of ClassTransLogDetails)
      ' Uses the caller's open connection: a zone containing the point wins over a database
      ' address, and the chosen name goes to zoneName. materialName is set from the zone as a side
      ' effect.
      Try
         Dim sendMsglistNew As New List(Of ClassTransLogDetails)
         For Each sm As ClassTransLogDetails In sendMsglist
            Dim tmpAddr As String
            tmpAddr = GetAddrByDistanceFromZone(sm.lng, sm.lat, zoneList, sm, True)
            If tmpAddr.Length = 0 Then
               tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 1)
            End If
            If tmpAddr.Length = 0 Then
               tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 10)
            End If
            If tmpAddr.Length = 0 Then
               tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 50)
            End If
            sm.zoneName = tmpAddr
            sendMsglistNew.Add(sm)
         Next
         Return sendMsglistNew
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddrFromZone")
      End Try
      Return sendMsglist
   End Function
   ''' <summary>
   ''' 判断坐标所在区域，返回区域名称
   ''' </summary>
   ''' <param name="lng"></param>
   ''' <param name="lat"></param>
   ''' <param name="zoneList">区域信息列表</param>
   ''' <param name="ld"></param>
   ''' <param name="isBegin"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function GetAddrByDistanceFromZone(ByVal lng As Decimal, ByVal lat As Decimal, ByVal zoneList As List(Of MMLine), ByVal ld As ClassTransLogDetails, ByVal isBegin As Boolean) As String
      ' Converts the point with CorrectLngLat (cGCJ02) and returns infoName of the first zone in
      ' zoneList whose polygon holds it. When isBegin is True the zone's DisplayContent is also
      ' stored in ld.materialName. Zero coordinates, no matching zone or an exception give an
      ' empty string.
      Try
         If lng = 0 Or lat = 0 Then
            Return ""
         End If
         For Each zone As MMLine In zoneList
            Dim bt As Decimal = lng
            Dim bg As Decimal = lat
            Mapx.ModuleMapx.CorrectLngLat(EnumIsGoogleMap.cGCJ02, bt, bg)
            Dim pointInPolyGon As Boolean = zone.IsPointInPolyGon(New Mapx.MMapPoint(bt, bg))
            If pointInPolyGon Then
               If isBegin Then
                  ld.materialName = zone.DisplayContent
               End If
               Return zone.infoName
            End If
         Next
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddrByDistance")
      End Try
      Return ""
   End Function

   ''' <summary>
   ''' 获取详细地址，并将地址存入到addr中
   ''' </summary>
   ''' <param name="sendMsglist">待获取地址的记录列表</param>
   ''' <param name="addrManager">数据库操纵类</param>
   ''' <param name="addrDatabaseConnectionString"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassTransLogDetails), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String, ByVal zoneList As List(Of MMLine)) As List(Of ClassTransLogDetails)
      ' Opens its own connection and resolves both ends of each record: the start fills zoneName
      ' and, through isBegin True, materialName; the end fills endZoneName without touching
      ' materialName. Zones are tried first, then the database with growing jd.
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassTransLogDetails)
            For Each sm As ClassTransLogDetails In sendMsglist
               '装入地址
               tmpAddr = GetAddrByDistanceFromZone(sm.lng, sm.lat, zoneList, sm, True)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 1)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 50)
               End If
               sm.zoneName = tmpAddr
               tmpAddr = GetAddrByDistanceFromZone(sm.endLng, sm.endLat, zoneList, sm, False)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 1)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 50)
               End If
               sm.endZoneName = tmpAddr

               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
#End Region
   ''' <summary>
   ''' Fills startAddr and endAddr of each taxi trip from its start and end coordinates over one
   ''' connection.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassTaxiRunningInfo), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassTaxiRunningInfo)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassTaxiRunningInfo)
            For Each sm As ClassTaxiRunningInfo In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.startLng, sm.startLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.startLng, sm.startLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.startLng, sm.startLat, myConn, 50)
               End If
               sm.startAddr = tmpAddr

               tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 50)
               End If
               sm.endAddr = tmpAddr

               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function

   ''' <summary>
   ''' Writes each record's address into Tag and leaves Vno alone, unlike the GetAddr overload for
   ''' ClassSendMsg, which copies MySendInfoSeq into Vno first.
   ''' </summary>
   Public Function GetAddrVnoOri(ByVal sendMsglist As List(Of ClassSendMsg), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassSendMsg)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassSendMsg)
            For Each sm As ClassSendMsg In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 50)
               End If
               sm.Tag = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function


   Public Function GetAddr(ByVal sendMsglist As List(Of ClassSendMsg), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassSendMsg)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassSendMsg)
            For Each sm As ClassSendMsg In sendMsglist
               ' Vno takes MySendInfoSeq for each processed record whether or not an address is
               ' found.
               sm.Vno = sm.MySendInfoSeq
               tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myConn, 50)
               End If
               sm.Tag = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function

   ''' <summary>
   ''' 获取地址信息
   ''' </summary>
   ''' <param name="sendMsglist">待获取地址的记录列表</param>
   ''' <param name="addrManager">数据库操纵类</param>
   ''' <param name="myConn">数据库连接</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassSendMsg), ByVal addrManager As ClassAddrManager, ByVal myconn As SqlClient.SqlConnection) As List(Of ClassSendMsg)
      ' Same as the connection-string overload but on the caller's connection, which must already
      ' be open and is left open.
      Try


         Dim sendMsglistNew As New List(Of ClassSendMsg)
         For Each sm As ClassSendMsg In sendMsglist
            sm.Vno = sm.MySendInfoSeq
            Dim tmpAddr As String
            tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myconn, 1)
            If tmpAddr.Length = 0 Then
               tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myconn, 10)
            End If
            If tmpAddr.Length = 0 Then
               tmpAddr = GetAddrByDistance(addrManager, sm.MyRecLongtitude, sm.MyRecLatitude, myconn, 50)
            End If
            sm.Tag = tmpAddr
            sendMsglistNew.Add(sm)
         Next
         Return sendMsglistNew
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function


   ''' <summary>
   ''' Looks up the address of PreExtendInfo's position and stores it in Tag of each report.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassExtendInfoReport), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassExtendInfoReport)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassExtendInfoReport)
            For Each sm As ClassExtendInfoReport In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.PreExtendInfo.MyRecLongtitude, sm.PreExtendInfo.MyRecLatitude, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.PreExtendInfo.MyRecLongtitude, sm.PreExtendInfo.MyRecLatitude, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.PreExtendInfo.MyRecLongtitude, sm.PreExtendInfo.MyRecLatitude, myConn, 50)
               End If
               sm.Tag = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
   ''' <summary>
   ''' Resolves three positions per daily report, start, end and maximum, into startAddr, endAddr
   ''' and maxAddr, each with its own 1/10/50 escalation.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassDailyReport), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassDailyReport)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim dailyAddrNew As New List(Of ClassDailyReport)
            For Each sm As ClassDailyReport In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.longititude, sm.latitude, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.longititude, sm.latitude, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.longititude, sm.latitude, myConn, 50)
               End If
               sm.startAddr = tmpAddr
               tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.endLng, sm.endLat, myConn, 50)
               End If
               sm.endAddr = tmpAddr
               tmpAddr = GetAddrByDistance(addrManager, sm.maxLng, sm.maxLat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.maxLng, sm.maxLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.maxLng, sm.maxLat, myConn, 50)
               End If
               sm.maxAddr = tmpAddr
               dailyAddrNew.Add(sm)
            Next
            Return dailyAddrNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
   ''' <summary>
   ''' Fills addr of each driver work log from its lng/lat over one connection.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassDriverWorkLog), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassDriverWorkLog)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassDriverWorkLog)
            For Each sm As ClassDriverWorkLog In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.lng, sm.lat, myConn, 50)
               End If
               sm.addr = tmpAddr
               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
   ''' <summary>
   ''' Fills beginAddr and currentAddr from the begin and current coordinates of each report.
   ''' </summary>
   Public Function GetAddr(ByVal sendMsglist As List(Of ClassZenrirenOnlineFiveDataReport), ByVal addrManager As ClassAddrManager, ByVal addrDatabaseConnectionString As String) As List(Of ClassZenrirenOnlineFiveDataReport)
      Try
         Using myConn As New SqlClient.SqlConnection(addrDatabaseConnectionString)
            myConn.Open()
            Dim tmpAddr As String
            Dim sendMsglistNew As New List(Of ClassZenrirenOnlineFiveDataReport)
            For Each sm As ClassZenrirenOnlineFiveDataReport In sendMsglist
               tmpAddr = GetAddrByDistance(addrManager, sm.beginLng, sm.beginLat, myConn, 1)

               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.beginLng, sm.beginLat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.beginLng, sm.beginLat, myConn, 50)
               End If
               sm.beginAddr = tmpAddr

               tmpAddr = GetAddrByDistance(addrManager, sm.curLng, sm.curlat, myConn, 1)
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.curLng, sm.curlat, myConn, 10)
               End If
               If tmpAddr.Length = 0 Then
                  tmpAddr = GetAddrByDistance(addrManager, sm.curLng, sm.curlat, myConn, 50)
               End If
               sm.currentAddr = tmpAddr

               sendMsglistNew.Add(sm)
            Next
            Return sendMsglistNew
         End Using
      Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAddr")
      End Try
      Return sendMsglist
   End Function
#End Region
#Region "智能文字分段"
   ''' <summary>
   ''' Cuts srcStr into splitLen-character chunks joined by splitStr, with none after the last
   ''' chunk: "abcdefg" with "|" and 3 gives "abc|def|g", and "abcdef" gives "abc|def". splitLen
   ''' must be positive, as the position advances by it.
   ''' </summary>
   Public Function SplitStringWithSplitter(ByVal srcStr As String, ByVal splitStr As String, ByVal splitLen As Integer) As String
      Dim rr As Integer = 1
      Dim sb As New Text.StringBuilder
      Do While rr <= srcStr.Length
         If rr + splitLen <= srcStr.Length Then
            sb.AppendFormat("{0}{1}", Mid(srcStr, rr, splitLen), splitStr)
         Else
            sb.AppendFormat("{0}", Mid(srcStr, rr, srcStr.Length - rr + 1), splitStr)
         End If
         rr += splitLen
      Loop
      Return sb.ToString()
   End Function
#End Region

   ''' <summary>
   ''' Table families; GetTablePrefixName uses the member name as the table prefix except for
   ''' offline, so member names are part of the table names.
   ''' </summary>
   Public Enum EnumTableName As Integer
      planetdata = 0
      extendinfo = 1
      photos = 2
      alert = 3
      offline = 4
      dailyReport = 5
      VehicleStateReport = 6
      workState = 7
      TaxiRunningInfo = 8
      voice = 9
      RockVedaLogin = 10
      RockVedaState = 11
      oilReport = 12
   End Enum
   ''' <summary>
   ''' Chooses whether GetTableName and GetMonthStr work per month or per day.
   ''' </summary>
   Public Enum EnumTableStoreType As Byte
      byMonth = 0
      byDaily = 1
   End Enum
   ''' <summary>
   ''' Carried in MyRecBytesTotal by SetPhoneAddr to choose the address lookup source.
   ''' </summary>
   Public Enum SearchAddrType As Integer
      Google = 0
      Local = 1
   End Enum

End Module
