' Stores and reads photo rows in SQL Server and rebuilds photos that arrive from terminals as
' numbered packets. On the database side, GetTableName chooses a month table from a date, and
' every query result is mapped through GetClassFromReader into a ClassSendMsg. On the assembly
' side, Add keys each packet by a (terminal id, camera) pair in cameraList and returns a framed
' copy of the packet from GetPhotoSendBytes. A photo is reported through RecEntirePhotoData once a
' packet holding FF D9 arrives and CheckRequireList is empty. Otherwise one of two timers asks for
' missing packets, gives up after a retry limit, or drops the entry.
Imports System.Timers
Public Class ClassPhotoManager
#Region "1"
    ''' <summary>
    ''' Opens and disposes its own connection, then defers to the overload that takes a connection.
    ''' A failure to connect is logged and returns -1, the same value the overload gives on its own
    ''' errors.
    ''' </summary>
    Public Function DeletePhotoByVsnSystemTime(ByVal dbStr As String, ByVal vsn As Integer, ByVal systemtime As Date) As Integer
        Try
            Using myconn As New SqlClient.SqlConnection(dbStr)
                myconn.Open()
                Return DeletePhotoByVsnSystemTime(myconn, vsn, systemtime)
            End Using
        Catch Ex As Exception
            My.Application.Log.WriteException(Ex, TraceEventType.Critical, "DeletePhotoByVsnSystemTime")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' The caller must pass an open connection. Returns the value from SqlExecuteNonQuery, or -1 if
    ''' building or running the statement throws.
    ''' </summary>
    Public Function DeletePhotoByVsnSystemTime(ByVal sqlconn As SqlClient.SqlConnection, ByVal vsn As Integer, ByVal systemtime As Date) As Integer
        Try
            Dim tblname = GetTableName(systemtime, EnumTableName.photos, EnumTableStoreType.byMonth)
            ' Deletes rows strictly within one second either side of systemtime, in that month's
            ' table only.
            Dim sql As String = "delete from " & tblname & " where VehicleSN=" & vsn & " and systemtime>'" & SqlDateText(DateAdd(DateInterval.Second, -1, systemtime)) & "' and systemtime<'" & SqlDateText(DateAdd(DateInterval.Second, 1, systemtime)) & "'"
            DeletePhotoByVsnSystemTime = SqlExecuteNonQuery(sqlconn, sql)
            Exit Function
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeletePhotoByVsnSystemTime")
        End Try
        DeletePhotoByVsnSystemTime = -1
    End Function
    ''' <summary>
    ''' The target month table and the stored SystemTime both come from Now, not from any time the
    ''' terminal sent. sqlConn must already be open. Errors are logged and swallowed, so the caller
    ''' cannot tell whether the row was written.
    ''' </summary>
    Public Sub InsertPhoto(ByVal myTerminalID As String, ByVal photoByte() As Byte, ByVal lng As Decimal, ByVal lat As Decimal, ByVal speed As Short, ByVal cameraNo As Integer, ByVal vsn As Integer, ByVal sqlConn As SqlClient.SqlConnection, ByVal mmType As EnumMultiMediaType, ByVal mmFormat As GBPlatform.EnumGBMultiMediaFormatCode, ByVal mmSource As GBPlatform.EnumGBMutiMediaEventCode)
        Try
            Dim tblname = GetTableName(Now, EnumTableName.photos, EnumTableStoreType.byMonth)
            Using dbCmd As New SqlClient.SqlCommand()
                With dbCmd
                    .CommandText = "INSERT INTO " & tblname & " ([VehicleSN], [SystemTime], [photo],[longititude], [latitude], [speed],[cameraNo], [mmType], [mmFormat], [mmSource]) VALUES (@VehicleSN, @SystemTime, @photo, @lng, @lat, @speed, @cameraNo, @mmType, @mmFormat, @mmSource);"
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .Parameters.Add("@VehicleSN", SqlDbType.Int)
                    .Parameters.Add("@SystemTime", SqlDbType.DateTime)
                    .Parameters.Add("@photo", SqlDbType.VarBinary)
                    .Parameters.Add("@lng", SqlDbType.Float)
                    .Parameters.Add("@lat", SqlDbType.Float)
                    ' speed arrives as a Short but is sent as a Float column value; the three enum
                    ' values below are sent as TinyInt.
                    .Parameters.Add("@speed", SqlDbType.Float)
                    .Parameters.Add("@cameraNo", SqlDbType.Int)
                    .Parameters.Add("@mmType", SqlDbType.TinyInt)
                    .Parameters.Add("@mmFormat", SqlDbType.TinyInt)
                    .Parameters.Add("@mmSource", SqlDbType.TinyInt)

                    .Parameters("@VehicleSN").Value = vsn
                    .Parameters("@SystemTime").Value = Now
                    .Parameters("@photo").Value = photoByte
                    .Parameters("@lng").Value = lng
                    .Parameters("@lat").Value = lat
                    .Parameters("@speed").Value = speed
                    .Parameters("@cameraNo").Value = cameraNo
                    .Parameters("@mmType").Value = mmType
                    .Parameters("@mmFormat").Value = mmFormat
                    .Parameters("@mmSource").Value = mmSource
                    .ExecuteNonQuery()
                End With
            End Using
            Exit Sub
        Catch Ex As Exception
            My.Application.Log.WriteException(Ex, TraceEventType.Critical, "ClassPhotoManager_ InsertPhoto")
        End Try

        Exit Sub
    End Sub
    ''' <summary>
    ''' Fills a ClassSendMsg by reusing fields whose names do not match the data: camerano goes to
    ''' MyRecInterval, photoindex to MyRecBytesTotal, GroupName to MyRemoteHostIP, mmType to
    ''' altitude, mmFormat to MyRecAngel and mmSource to MyRemotePort. The reader must supply
    ''' photoindex, VehicleNO and GroupName columns. Any missing column or failed conversion is
    ''' logged and yields Nothing, which every caller in this class skips.
    ''' </summary>
    Public Function GetClassFromReader(ByVal reader As SqlClient.SqlDataReader) As ClassSendMsg
        Try
            With reader
                Dim cl As New ClassSendMsg
                cl.MyRecDate = .Item("SystemTime")
                cl.Tag = .Item("photo")
                ' Columns that may be null go through the isXxxDbNull helpers; the others are read
                ' raw with .Item.
                cl.MyRecLongtitude = isSingleDbNull(reader, "longititude")
                cl.MyRecLatitude = isSingleDbNull(reader, "latitude")
                cl.MyRecSpeed = isUshortDbNull(reader, "speed")
                cl.MyRecInterval = isIntDbNull(reader, "camerano")
                cl.MyRecBytesTotal = .Item("photoindex")
                cl.Vno = .Item("VehicleNO")
                cl.VehicleSN = .Item("VehicleSN")
                cl.MyRemoteHostIP = isStrDbNull(reader, "GroupName")
                cl.altitude = .Item("mmType")
                cl.MyRecAngel = .Item("mmFormat")
                cl.MyRemotePort = .Item("mmSource")
                Return cl
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassPhotoManager_ GetClassFromReader")
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Reads the un-suffixed photos table, not a month table. Every matching row is loaded oldest
    ''' first, and only the newest one is returned. Returns Nothing when no row matches or on error.
    ''' </summary>
    Public Function CmdGetLastPhotoData(ByVal vsn As Integer, ByVal myconn As SqlClient.SqlConnection, ByVal cameraNum As Integer) As ClassSendMsg
        Try
            Dim sql As String = "select photos.*, Vehicle.VehicleNO, GroupInfo.GroupName from photos  INNER JOIN  Vehicle ON photos.VehicleSN = Vehicle.VehicleSN LEFT JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN LEFT JOIN GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID where photos.vehiclesn= " & vsn
            Dim sqlwhere As String = String.Empty
            ' Camera 0 also matches rows with a null camerano, and 99 drops the camera filter. Any
            ' other number must match exactly; for example, 3 appends " and photos.camerano=3".
            Select Case cameraNum
                Case 0
                    sqlwhere = sql & " and (photos.camerano=" & cameraNum & " or photos.camerano is null) order by photos.systemTime asc"
                Case 99
                    sqlwhere = sql & " order by photos.systemTime asc"
                Case Else
                    sqlwhere = sql & " and photos.camerano=" & cameraNum & " order by photos.systemTime asc"
            End Select

            Dim done As New List(Of ClassSendMsg)
            Using dr = SqlGetReader(myconn, sqlwhere, "CmdGetLastPhotoData")
                Try
                    With dr
                        Dim myrecData As ClassSendMsg
                        While .Read
                            myrecData = GetClassFromReader(dr)
                            If Not myrecData Is Nothing Then
                                done.Add(myrecData)
                            End If
                        End While
                    End With
                    ' The rows are sorted by ascending systemTime, so the last item in the list is
                    ' the most recent photo.
                    If done.Count > 0 Then Return done(done.Count - 1)
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetLastPhotoData1")
                End Try
            End Using
        Catch ex As Exception
            ' The logging call sits in its own Try so that a failure while formatting the message
            ' cannot escape the function.
            Try
                My.Application.Log.WriteEntry("CmdGetLastPhotoData" & ex.Message & "stack:---" & ex.StackTrace)
            Catch ex2 As Exception
                My.Application.Log.WriteEntry("CmdGetLastPhotoData ShowStackTrace Error")
            End Try
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Only the table for startTime's month is searched, so a range that runs into the next month
    ''' misses that month's rows. Both bounds are exclusive. Returns Nothing, not an empty list,
    ''' when no row matches.
    ''' </summary>
    Public Function CmdGetPhotoDataByDate(ByVal vsn As Integer, ByVal myconn As SqlClient.SqlConnection, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal cameraNum As Integer, ByVal vi As ClassVehicleInfo) As List(Of ClassSendMsg)
        Try

            Dim tableName As String = GetTableName(startTime, EnumTableName.photos, EnumTableStoreType.byMonth)
            ' The string ends inside an open quote after the endTime text. Each branch below
            ' starts with "'" to close it, so any new branch must do the same.
            Dim sql As String = "select " & tableName & ".*, Vehicle.VehicleNO, GroupInfo.GroupName from " & tableName & " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN LEFT JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN LEFT JOIN GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID where " & tableName & ".vehiclesn= " & vsn & " and " & tableName & ".systemTime > '" & SqlDateText(startTime) & "' and " & tableName & ".systemtime < '" & SqlDateText(endTime)
            Dim sqlwhere As String = String.Empty
            Select Case cameraNum
                Case 0
                    sqlwhere = sql & "' and (" & tableName & ".camerano=" & cameraNum & " or " & tableName & ".camerano is null) order by " & tableName & ".systemTime asc"
                Case 99
                    sqlwhere = sql & "' order by " & tableName & ".systemTime asc"
                Case Else
                    sqlwhere = sql & "' and " & tableName & ".camerano=" & cameraNum & " order by " & tableName & ".systemTime asc"
            End Select
            Dim done As New List(Of ClassSendMsg)
            Using dr = SqlGetReader(myconn, sqlwhere, "CmdGetPhotoDataByDate")
                Try
                    With dr
                        Dim myrecData As ClassSendMsg


                        While .Read
                            myrecData = GetClassFromReader(dr)
                            If Not myrecData Is Nothing Then done.Add(myrecData)
                        End While
                        If done.Count > 0 Then
                            Return done
                        Else
                            Return Nothing
                        End If

                    End With


                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetPhotoDataByDate1")
                End Try

            End Using

        Catch ex As Exception
            Try
                My.Application.Log.WriteEntry("CmdGetPhotoDataByDate" & ex.Message & "stack:---" & ex.StackTrace)
            Catch ex2 As Exception
                My.Application.Log.WriteEntry("CmdGetPhotoDataByDate ShowStackTrace Error")
            End Try
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' startTime only chooses the month table. The query has no vehicle or time condition, so it
    ''' returns that month's rows for every vehicle, filtered only by camera. Because the base text
    ''' has no WHERE, the branches add their own " where".
    ''' </summary>
    Public Function CmdGetPhotoDataByDate(ByVal myconn As SqlClient.SqlConnection, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal cameraNum As Integer) As List(Of ClassSendMsg)
        Try
            Dim tableName As String = GetTableName(startTime, EnumTableName.photos, EnumTableStoreType.byMonth)
            Dim sql As String = "SELECT " & tableName & ".*,Vehicle.VehicleNO, GroupInfo.GroupName  FROM " & tableName & " INNER JOIN  Vehicle ON " & tableName & ".VehicleSN = Vehicle.VehicleSN LEFT JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN LEFT JOIN GroupInfo ON _Grouping.GroupID = GroupInfo.GroupID "
            Dim sqlwhere As String = String.Empty
            Select Case cameraNum
                Case 0
                    sqlwhere = sql & " where (" & tableName & ".camerano=" & cameraNum & " or " & tableName & ".camerano is null) order by " & tableName & ".systemTime asc"
                Case 99
                    sqlwhere = sql & " order by " & tableName & ".systemTime asc"
                Case Else
                    sqlwhere = sql & " where " & tableName & ".camerano=" & cameraNum & " order by " & tableName & ".systemTime asc"
            End Select
            Dim done As New List(Of ClassSendMsg)
            Using dr = SqlGetReader(myconn, sqlwhere, "CmdGetPhotoDataByDate")
                Try
                    With dr
                        Dim myrecData As ClassSendMsg


                        While .Read
                            myrecData = GetClassFromReader(dr)
                            If Not myrecData Is Nothing Then done.Add(myrecData)
                        End While
                        If done.Count > 0 Then
                            Return done
                        Else
                            Return Nothing
                        End If

                    End With
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "CmdGetPhotoDataByDate4")
                End Try

            End Using

        Catch ex As Exception
            Try
                My.Application.Log.WriteEntry("CmdGetPhotoDataByDate" & ex.Message & "stack:---" & ex.StackTrace)
            Catch ex2 As Exception
                My.Application.Log.WriteEntry("CmdGetPhotoDataByDate ShowStackTrace Error")
            End Try
        End Try
        Return Nothing
    End Function
#End Region
    ''' <summary>
    ''' Maps a (terminal id, camera) key to the time CheckResendPhoto queued it. checkTimer_Elapsed
    ''' drains it.
    ''' </summary>
    Private checkList As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private WithEvents checkTimer As New Timers.Timer
    ''' <summary>
    ''' Photos being assembled, keyed by KeyValuePair(Of String, Integer) of terminal id and camera
    ''' number. KeyValuePair compares by value, so a newly built pair with the same tid and camera
    ''' finds the entry. The Synchronized wrapper guards single operations, because the timer
    ''' handlers run on thread-pool threads.
    ''' </summary>
    Private cameraList As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private WithEvents timerCheck As New Timers.Timer
    ''' <summary>
    ''' Sets checkTimer to 3 seconds but never starts timerCheck, so with this constructor the
    ''' periodic sweep in timerCheck_Elapsed never runs.
    ''' </summary>
    Public Sub New()
        checkTimer.Interval = 3000
    End Sub
    ''' <summary>
    ''' Reports both table sizes for diagnostics.
    ''' </summary>
    Public Function GetMem() As String
        Return String.Format("Photo checkList:{0},cameraList:{1}", checkList.Count, cameraList.Count)
    End Function

    ''' <summary>
    ''' When this is raised, c.Tag holds the packet number to ask for. For all three ClassCamera
    ''' events, sender is a Date (recDate or Now), not this manager.
    ''' </summary>
    Public Event NeedResendEvent(ByVal sender As Object, ByVal c As ClassCamera)
    Public Event RecDataError(ByVal sender As Object, ByVal c As ClassCamera)
    Public Event RecEntirePhotoData(ByVal sender As Object, ByVal c As ClassCamera)
    ''' <summary>
    ''' Raised for every non-empty packet in Add, before it is merged into a photo.
    ''' </summary>
    Public Event RecProcess(ByVal camera As Integer, ByVal packet As Integer, ByVal tid As String, ByVal data As Array)
    ''' <summary>
    ''' Starts the sweep timer but leaves checkTimer at the Timers.Timer default interval of 100 ms.
    ''' </summary>
    Public Sub New(ByVal interval As Integer)
        timerCheck.Interval = interval
        timerCheck.Start()
    End Sub
    ''' <summary>
    ''' Lays out the frame: a 15-byte tid, then camera, imgNo, packNo (UInt16) and payload length
    ''' (UInt16), then the payload, lng and lat as Single, speed as UInt16, recDate.ToBinary as 8
    ''' bytes, and finally mmType, mmFormat and mmSource as one byte each. Multi-byte values use
    ''' BitConverter's machine byte order.
    ''' </summary>
    Public Function GetPhotoSendBytes(ByVal tid As String, ByVal camera As Byte, ByVal imgNo As Byte, ByVal packNo As UInt16, ByVal packData() As Byte, ByVal recDate As Date, ByVal EmptyFlag As EmptyFlag, ByVal lng As Decimal, ByVal lat As Decimal, ByVal speed As UInt16, ByVal mmType As EnumMultiMediaType, ByVal mmFormat As GBPlatform.EnumGBMultiMediaFormatCode, ByVal mmSource As GBPlatform.EnumGBMutiMediaEventCode) As Byte()
        Try

            Dim cc As ClassCamera = GetCamera(tid, camera)
            Dim dataPosition As Integer = 0
            Dim curDataTransLength As UInt16
            ' Upper bound 41+n gives 42+n bytes, for example 554 bytes for a 512-byte packet. The
            ' offsets assume ConvertStringToArray returns exactly 15 bytes.
            Dim sendData(21 + packData.Length + 4 + 4 + 2 - 1 + 8 + 3) As Byte
            Dim tempConvert() As Byte
            tempConvert = ConvertStringToArray(tid, 15)
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            sendData(dataPosition) = camera
            dataPosition += 1
            sendData(dataPosition) = imgNo
            dataPosition += 1
            tempConvert = BitConverter.GetBytes(packNo)
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            ' A payload longer than 65535 bytes overflows the UInt16, which is logged and returns
            ' Nothing.
            curDataTransLength = packData.Length
            tempConvert = BitConverter.GetBytes(curDataTransLength)
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            Array.Copy(packData, 0, sendData, dataPosition, packData.Length)
            dataPosition += packData.Length
            tempConvert = BitConverter.GetBytes(Convert.ToSingle(lng))
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            tempConvert = BitConverter.GetBytes(Convert.ToSingle(lat))
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            tempConvert = BitConverter.GetBytes(speed)
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            ' ToBinary keeps the DateTime Kind; DateTime.FromBinary reverses it.
            tempConvert = BitConverter.GetBytes(recDate.ToBinary)
            Array.Copy(tempConvert, 0, sendData, dataPosition, tempConvert.Length)
            dataPosition += tempConvert.Length
            sendData(dataPosition) = mmType
            dataPosition += 1
            sendData(dataPosition) = mmFormat
            dataPosition += 1
            sendData(dataPosition) = mmSource
            Return sendData
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPhotoSendBytes")
        End Try
        Return Nothing
    End Function
    Public Function GetCameraListCount() As Integer
        Return cameraList.Count
    End Function
    ''' <summary>
    ''' Hashtable.Item returns Nothing for an absent key rather than throwing, so Nothing means no
    ''' photo is in progress for that camera.
    ''' </summary>
    Public Function GetCamera(ByVal tid As String, ByVal camera As Integer) As ClassCamera
        Try
            Dim dicKey As New KeyValuePair(Of String, Integer)(tid, camera)
            Return cameraList.Item(dicKey)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCamera")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Merges one packet into the photo being built for (tid, camera) and returns its framed bytes.
    ''' It returns Nothing for an all-empty packet, for a first packet that is not a JPEG start, or
    ''' on any error.
    ''' </summary>
    Public Function Add(ByVal tid As String, ByVal camera As Integer, ByVal photoSerialNum As Integer, ByVal photoPackNum As Integer, ByVal photoData As Array, ByVal emptyFlag As EmptyFlag, ByVal recDate As Date, ByVal lng As Decimal, ByVal lat As Decimal, ByVal speed As Integer, ByVal mmType As EnumMultiMediaType, ByVal mmFormat As GBPlatform.EnumGBMultiMediaFormatCode, ByVal mmSource As GBPlatform.EnumGBMutiMediaEventCode) As Byte()
        Try
            ' A zero-length packet also counts as empty, because IsEmptyPhoto finds no differing
            ' byte.
            Dim emptyPhoto As Boolean = IsEmptyPhoto(photoData, emptyFlag)
            If emptyPhoto Then
                Return Nothing
            End If
            RaiseEvent RecProcess(camera, photoPackNum, tid, photoData)
            Dim dicKey As New KeyValuePair(Of String, Integer)(tid, camera)
            Dim cc As ClassCamera = cameraList.Item(dicKey)
            If Not cc Is Nothing Then '如果里面已经有一张的话

                ' photoSerialNum is only recorded when the entry is created; later packets join
                ' the existing entry whatever serial they carry.
                cc.LastRecTime = Now
                cc.BathPhotoPack(photoPackNum, photoData)
                Dim tmpPhotoSendDate As Date = cc.CreateTime
                ' Drops the fractional second, for example 10:15:30.742 becomes 10:15:30. The
                ' new-entry branch below passes CreateTime unrounded.
                Dim dtTime As New Date(tmpPhotoSendDate.Year, tmpPhotoSendDate.Month, tmpPhotoSendDate.Day, tmpPhotoSendDate.Hour, tmpPhotoSendDate.Minute, tmpPhotoSendDate.Second)
                ' On completion this removes and disposes cc. The re-store below therefore only
                ' happens while the photo is still open.
                Dim CheckFlag As Boolean = CheckJPEGEndFlag(cc, photoData, recDate)
                If Not CheckFlag Then
                    cameraList.Item(dicKey) = cc
                End If
                ' photoSerialNum is narrowed to a Byte and speed to a UInt16. A serial above 255
                ' or a negative speed throws, so the packet is logged and Nothing is returned.
                Return GetPhotoSendBytes(tid, camera, photoSerialNum, photoPackNum, photoData, dtTime, emptyFlag, lng, lat, speed, mmType, mmFormat, mmSource)

            Else

                ' Only a packet starting with the JPEG start marker FF D8 starts a new photo. A
                ' packet shorter than 2 bytes throws and is dropped through the catch.
                If photoData(0) <> &HFF Or photoData(1) <> &HD8 Then Return Nothing
                cc = New ClassCamera
                With cc
                    .CameraNo = camera
                    .Lng = Convert.ToSingle(lng)
                    .Lat = Convert.ToSingle(lat)
                    .Speed = speed
                    .PhotoNum = photoSerialNum
                    .LastRecTime = Now
                    .CreateTime = Now
                    .mmFormat = mmFormat
                    .mmSource = mmSource
                    .mmType = mmType
                    .BathPhotoPack(photoPackNum, photoData)
                    .Terminalid = tid

                End With
                cameraList.Add(dicKey, cc)
                Return GetPhotoSendBytes(tid, camera, photoSerialNum, photoPackNum, photoData, cc.CreateTime, emptyFlag, lng, lat, speed, mmType, mmFormat, mmSource)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCameraManager_Add")

        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Searches only the current packet for FF D9, so a marker split across two packets is not
    ''' detected here. Returns True only when the photo was reported complete, removed from
    ''' cameraList and disposed. If packets are still required, IsRecEndFlag is set and the timers
    ''' take over.
    ''' </summary>
    Public Function CheckJPEGEndFlag(ByVal cc As ClassCamera, ByVal photoData As Array, ByVal recDate As Date) As Boolean
        Try

            Dim index As Integer = GetEndFlagIndex(photoData)
            If index <> -1 Then
                cc.IsRecEndFlag = True
                Dim lc As List(Of Integer) = cc.CheckRequireList()
                If Not lc Is Nothing Then

                    If lc.Count = 0 Then
                        RaiseEvent RecEntirePhotoData(recDate, cc)
                        cc.IsRaised = True
                        cameraList.Remove(New KeyValuePair(Of String, Integer)(cc.Terminalid, cc.CameraNo))
                        cc.Dispose()
                        Return True
                    End If
                End If

            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CheckJPEGEndFlag")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' flag is the EmptyFlag value narrowed to a Byte. The photo is empty only if every byte equals
    ''' it.
    ''' </summary>
    Public Function IsEmptyPhoto(ByVal photoData As Array, ByVal flag As Byte) As Boolean
        Dim b As Byte
        For Each b In photoData
            If b <> flag Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns the index of the first FF D9 pair, or -1. For example, [00, FF, D9] gives 1, and a
    ''' packet shorter than 2 bytes never enters the loop.
    ''' </summary>
    Public Function GetEndFlagIndex(ByVal photoData As Array) As Integer
        Try
            Dim i As Integer
            For i = 0 To photoData.Length - 2
                ' And does not short-circuit, but i + 1 stays in range because i stops at Length -
                ' 2.
                If photoData(i) = &HFF And photoData(i + 1) = &HD9 Then
                    Return i
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEndFlagIndex")
        End Try

        Return -1
    End Function
#Region "single Timer"
    ''' <summary>
    ''' Snapshots the entries first so that CheckIsEntirePhoto can remove photos while the loop
    ''' runs. CopyTo writes DictionaryEntry items, so keys(i).Value is the ClassCamera, read
    ''' late-bound. If the table grows between sizing and copying, CopyTo throws and that tick is
    ''' skipped.
    ''' </summary>
    Private Sub timerCheck_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerCheck.Elapsed
        Try
            Dim clist As New List(Of ClassCamera)
            Dim keys(cameraList.Count - 1) As Object
            cameraList.CopyTo(keys, 0)
            Dim i As Integer
            For i = 0 To keys.Length - 1
                If Not keys(i) Is Nothing Then
                    CheckIsEntirePhoto(keys(i).Value, clist)
                End If
            Next
            ' Timed-out entries collected in clist are only removed after the scan has finished.
            For Each c In clist

                cameraList.Remove(New KeyValuePair(Of String, Integer)(c.Terminalid, c.CameraNo))
                c.Dispose()

            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "photo_timerCheck_Elapsed")
        End Try
    End Sub

    ''' <summary>
    ''' If the end marker has been seen and packets are still missing, one missing packet number is
    ''' requested per tick, cycling through the list. With RetryCount starting at 0, four requests
    ''' go out before the fifth tick reports the photo as it is and drops it. If nothing is missing,
    ''' the photo is reported and dropped at once.
    ''' </summary>
    Public Sub CheckIsEntirePhoto(ByVal cc As ClassCamera, ByRef cl As List(Of ClassCamera))
        Try
            With cc
                Dim dicKey As New KeyValuePair(Of String, Integer)(cc.Terminalid, cc.CameraNo)
                If .IsRecEndFlag Then
                    Dim ilist As List(Of Integer) = cc.CheckRequireList
                    If Not ilist Is Nothing Then
                        If ilist.Count > 0 Then

                            ' The required list shrinks as packets arrive, so the position wraps.
                            ' For example, with missing [7, 9] the ticks request 7, then 9, then 7
                            ' again.
                            If .ResendPosition >= ilist.Count Then
                                .ResendPosition = 0
                            End If
                            cc.Tag = ilist(.ResendPosition)
                            .RetryCount += 1

                            If .RetryCount < 5 Then
                                RaiseEvent NeedResendEvent(Now, cc)
                                .ResendPosition += 1
                            Else
                                RaiseEvent RecEntirePhotoData(Now, cc)
                                cameraList.Remove(dicKey)
                                .IsRaised = True
                                .ResendPosition = 0
                                .Dispose()
                            End If


                        Else
                            RaiseEvent RecEntirePhotoData(Now, cc)
                            cameraList.Remove(dicKey)
                            .IsRaised = True
                            .ResendPosition = 0
                            .Dispose()
                        End If

                    End If

                Else
                    ' Without an end marker, the age of the last packet decides: 21–30 s reports
                    ' the partial photo once (IsRaised guards this) but keeps it, and 31–40 s
                    ' raises RecDataError and queues the entry for removal. A tick must land in
                    ' that 31–40 window, so a sweep interval over ten seconds can skip past it and
                    ' leave the entry in cameraList.
                    Dim dsecond As Integer = DateDiff(DateInterval.Second, .LastRecTime, Now)
                    Select Case dsecond
                        Case 10 To 20

                        Case 21 To 30
                            If Not .IsRaised Then
                                RaiseEvent RecEntirePhotoData(Now, cc)
                                .IsRaised = True
                                .ResendPosition = 0
                            End If

                        Case 31 To 40
                            .IsRaised = False
                            .ResendPosition = 0
                            RaiseEvent RecDataError(Now, cc)
                            cl.Add(cc)

                    End Select
                End If

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "photo_timerCheck_Elapsed2")
        End Try

    End Sub
#End Region

#Region "Timer"
    ''' <summary>
    ''' Queues the key only while a photo is in progress for it, and at most once. It also
    ''' re-enables checkTimer, which switches itself off when the queue is empty.
    ''' </summary>
    Public Sub CheckResendPhoto(ByVal tid As String, ByVal camera As Integer, ByVal mapBlock As Byte)
        Try
            Dim dicKey As New KeyValuePair(Of String, Integer)(tid, camera)
            Dim cc As ClassCamera = cameraList.Item(dicKey)
            If Not cc Is Nothing Then
                If Not checkList.ContainsKey(dicKey) Then
                    checkList.Add(dicKey, Now)
                    checkTimer.Enabled = True
                End If
            Else
                dicKey = Nothing
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ResendPhoto")

        End Try

    End Sub

    ''' <summary>
    ''' Locks the queue's SyncRoot for the whole pass. Keys queued more than 3 seconds ago get one
    ''' CheckIsEntirePhotoNow call and are then dequeued. Keys whose photo is no longer in
    ''' cameraList are left in checkList, so they keep the timer enabled.
    ''' </summary>
    Private Sub checkTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles checkTimer.Elapsed
        Try

            With checkList
                SyncLock .SyncRoot

                    If .Count > 0 Then
                        Dim newList As Hashtable = Hashtable.Synchronized(New Hashtable)
                        Dim de As DictionaryEntry
                        For Each de In checkList
                            If DateDiff(DateInterval.Second, de.Value, Now) > 3 Then
                                If Not cameraList.Item(de.Key) Is Nothing Then
                                    CheckIsEntirePhotoNow(cameraList.Item(de.Key))
                                    newList.Add(de.Key, de.Value)
                                End If

                            End If
                        Next
                        ' Removal is done after the enumeration, because changing a Hashtable
                        ' while For Each walks it throws.
                        For Each de In newList
                            checkList.Remove(de.Key)

                        Next
                        newList = Nothing
                    Else
                        checkTimer.Enabled = False

                    End If
                End SyncLock

            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "checkTimer_Elapsed")

        End Try

    End Sub

    ''' <summary>
    ''' With the end marker seen, this behaves like the sweep's end-marker branch. Without it, the
    ''' request is for the packet after the highest one received; for example, if GetMaxPhotoNum is
    ''' 12, Tag becomes 13. RetryCount is shared with the sweep, so requests from both paths count
    ''' towards the same limit of 5.
    ''' </summary>
    Public Sub CheckIsEntirePhotoNow(ByVal cc As ClassCamera)
        Try
            If cc Is Nothing Then Exit Sub
            With cc
                Dim dicKey As New KeyValuePair(Of String, Integer)(cc.Terminalid, cc.CameraNo)
                If .IsRecEndFlag Then

                    Dim ilist As List(Of Integer) = cc.CheckRequireList
                    If Not ilist Is Nothing Then
                        If ilist.Count > 0 Then
                            If .ResendPosition >= ilist.Count Then
                                .ResendPosition = 0
                            End If
                            cc.Tag = ilist(.ResendPosition)
                            .RetryCount += 1
                            If .RetryCount < 5 Then
                                RaiseEvent NeedResendEvent(Now, cc)
                                .ResendPosition += 1
                            Else
                                RaiseEvent RecEntirePhotoData(Now, cc)
                                cameraList.Remove(dicKey)
                                .IsRaised = True
                                .ResendPosition = 0
                                .Dispose()
                            End If


                        Else
                            RaiseEvent RecEntirePhotoData(Now, cc)
                            cameraList.Remove(dicKey)
                            .IsRaised = True
                            .ResendPosition = 0
                            .Dispose()
                        End If


                    End If

                Else
                    If .RetryCount < 5 Then
                        Dim num As Integer = cc.GetMaxPhotoNum()
                        ' c1 is the same object as cc, so setting its Tag also sets cc.Tag.
                        Dim c1 As ClassCamera = cc
                        c1.Tag = num + 1
                        RaiseEvent NeedResendEvent(Now, c1)
                        .RetryCount += 1

                    End If
                End If

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "photo_timerCheck_Elapsed1")
        End Try

    End Sub
#End Region

End Class
