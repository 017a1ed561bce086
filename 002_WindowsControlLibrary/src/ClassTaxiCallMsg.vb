' Holds one taxi call and turns it into a byte packet, and keeps a phone blacklist both in memory
' and in the TaxiCallPhoneBlack table. ClassTaxiCallMsg is a property bag whose constructor sets
' defaults. Its ToBytes lays the start point, destination, passenger count, call type, booking
' time, extra fee and call ID into one byte array with ModulePacket helpers.
' ClassTaxiCallPhoneBlackManager fills a synchronized Hashtable through SetBlackPhoneList, and
' IsBlackPhone answers from that table without a database query. Its database methods come in
' pairs: the connection-string overload opens a SqlConnection and delegates to the SqlConnection
' overload, which builds rows through GetClassFromReader.
Imports System.Data.SqlClient
Public Class ClassTaxiCallMsg

    '呼叫ID
    Public Property callID As Integer
    '呼叫时间
    Public Property callDate As DateTime = Now
    '呼叫发起来源 计算机客户端，调度机或者司机软件，司机手机
    Public Property callSrc As EnumAccessDeviceType
    '创建日期
    Public Property createDate As Date = Now
    '呼叫类型 预约，及时
    Public Property callType As EnumTaxiCallType
    '呼叫手机号
    Public Property callPhone As String
    '呼叫内容
    Public Property callContent As String

    '起点的坐标，经度
    Public Property depLng As Double
    '起点的坐标，纬度
    Public Property depLat As Double
    '起点的地名
    Public Property depAddr As String

    '目的地的坐标,经度
    Public Property destLng As Double
    '目的地坐标，纬度
    Public Property destLat As Double
    '目的地地名
    Public Property destAddr As String

    '呼叫状态
    Public Property oprState As EnumDatabaseOprState

    ''' <summary>
    ''' Strings start as empty rather than Nothing, coordinates and fees as 0, callID as -1 and the
    ''' call type as 及时叫车. callDate and createDate are set to Now again after their initializers
    ''' ran. ackVno stays Nothing, and oprState, isAcked, personCount and yuYueDate keep their
    ''' initializer or type defaults.
    ''' </summary>
    Public Sub New()
        callContent = ""
        callDate = Now
        callID = -1
        callLat = 0
        callLng = 0
        callPhone = ""
        callSrc = EnumAccessDeviceType.未知
        callType = EnumTaxiCallType.及时叫车
        createDate = Now
        depAddr = ""
        depLat = 0
        depLng = 0
        destAddr = ""
        xiaoFei = 0
        destLng = 0
        destLat = 0

        companyID = ""
        ackPhone = ""
        fei = 0
    End Sub

    ''' <summary>
    ''' Written by ToBytes as the booking time, in the 7 bytes the size sum reserves for it.
    ''' </summary>
    Public Property yuYueDate As Date = Now

    ''' <summary>
    ''' Written by ToBytes as a single byte.
    ''' </summary>
    Public Property personCount As Integer

    ''' <summary>
    ''' Covers the call, start and destination fields plus oprState, sn, success and xiaoFei.
    ''' companyID, the ack fields, the fee and pay fields, personCount and yuYueDate are not
    ''' included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String = ""
        With Me
            s = String.Format(
                "callContent:{0}, callDate:{1}, callID:{2}, callLat:{3}, callLng:{4}, " &
                "callPhone:{5}, callSrc:{6}, callType:{7}, createDate:{8}, depAddr:{9}, " &
                "depLat:{10}, depLng:{11}, destAddr:{12}, destLat:{13}, destLng:{14}, " &
                "oprState:{15}, sn:{16}, success:{17}, xiaoFei:{18}",
                .callContent, .callDate, .callID, .callLat, .callLng,
                .callPhone, .callSrc, .callType, .createDate, .depAddr,
                .depLat, .depLng, .destAddr, .destLat, .destLng,
                .oprState, .sn, .success, .xiaoFei)
        End With
        Return s

    End Function

    Public Property companyID As String

    Public Property ackDate As Date = Now

    Public Property isAcked As Voice.EnumTaxiCallAckResult
    '应答司机车辆编号
    Public Property ackVno As String
    '应答司机打电话的电话号码
    Public Property ackPhone As String

    '添加用于数据库操作的参数
    Public Property success As Boolean
    Public Property sn As Integer

    ''' <summary>
    ''' Fields follow in a fixed order with no padding: start longitude, start latitude, start
    ''' address length and bytes, then the same for the destination, then personCount, callType,
    ''' yuYueDate, xiaoFei and callID. Any exception is logged and the function returns Nothing, so
    ''' callers must test for Nothing before sending.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Try
            ' Trace entries mark how far serialization got before a failure.
            My.Application.Log.WriteEntry("ToBytes1")
            Dim depAddrArray() As Byte = ModulePacket.ConvertStringToArray(depAddr)
            Dim destAddrArray() As Byte = ModulePacket.ConvertStringToArray(destAddr)
            '总共字节数
            Dim bArray(9 + depAddrArray.Length + 4 + 4 + 1 + destAddrArray.Length + 1 + 1 + 7 + 1 + 2 - 1) As Byte
            ' bArray holds 30 bytes plus both address lengths. That is 9 for two 4-byte
            ' coordinates and a length byte, 9 again for the destination, then 1 + 1 + 7 + 1 + 2
            ' for the trailing fields. startIndex advances by each write's length, so the writes
            ' end exactly at the array's end only when the helpers return those lengths.
            Dim startIndex As Integer
            startIndex = 0
            ' Degrees are scaled by 100000 to keep five decimals. CLng rounds to the nearest whole
            ' number, sending halves to even, and \ 1 leaves the result unchanged. Example:
            ' 116.397428 becomes 11639742.8, then 11639743, which fits the 8 digits asked for.
            Dim www() As Byte = ModulePacket.GetBCDArray(CLng((depLng * 100000)) \ 1, 8, "")
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            www = ModulePacket.GetBCDArray(CLng((depLat * 100000)) \ 1, 8, "")
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            ' The address length goes into one byte. An encoded address longer than 255 bytes
            ' overflows this conversion and lands in the Catch.
            bArray(startIndex) = depAddrArray.Length
            startIndex += 1
            Array.Copy(depAddrArray, 0, bArray, startIndex, depAddrArray.Length)
            startIndex += depAddrArray.Length
            My.Application.Log.WriteEntry("ToBytes2")
            www = ModulePacket.GetBCDArray(CLng((destLng * 100000)) \ 1, 8, "")
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            www = ModulePacket.GetBCDArray(CLng((destLat * 100000)) \ 1, 8, "")
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            bArray(startIndex) = destAddrArray.Length
            startIndex += 1
            My.Application.Log.WriteEntry("ToBytes3")
            Array.Copy(destAddrArray, 0, bArray, startIndex, destAddrArray.Length)
            startIndex += destAddrArray.Length
            ' personCount and callType each take one byte. A value outside 0 to 255 overflows and
            ' ends in the Catch.
            bArray(startIndex) = personCount
            startIndex += 1
            bArray(startIndex) = callType
            startIndex += 1
            www = ConvertDateToBcdFullYear(yuYueDate)
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            ' Logs xiaoFei and callID, the two values converted next.
            My.Application.Log.WriteEntry("ToBytes4" & String.Format("xiaoFei:{0},callID:{1}", xiaoFei, callID))
            ' The Double is rounded to a whole number to fit one byte. A fee outside 0 to 255
            ' throws into the Catch.
            bArray(startIndex) = xiaoFei
            startIndex += 1
            ' callID fills the final 2 bytes of the array.
            www = ConvertShortToArray(callID)
            Array.Copy(www, 0, bArray, startIndex, www.Length)
            startIndex += www.Length
            Return bArray
        Catch ex As Exception
            ' The stack trace is appended to the message text as well as logged with the
            ' exception.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsg_ToBytes" & ex.StackTrace)
        End Try
        Return Nothing
    End Function
    '预计路费
    Public Property fei As Decimal

    Public Property feiDbSn As Integer

    Public Property driverPayStatus As EnumPayStatus

    Public Property passengerPayStatus As EnumPayStatus

    Public Property navDistance As Decimal

    Public Property xiaoFei As Double

    ''' <summary>
    ''' Backing field for callLng. The call coordinates appear in ToString but are not written by
    ''' ToBytes.
    ''' </summary>
    Private callLngValue As Double
    Public Property callLng As Double
        Get
            Return callLngValue
        End Get
        Set(value As Double)
            callLngValue = value
        End Set
    End Property
    Private callLatValue As Double
    Public Property callLat As Double
        Get
            Return callLatValue
        End Get
        Set(value As Double)
            callLatValue = value
        End Set
    End Property

End Class


Public Class ClassTaxiCallPhoneBlackManager
    Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack)
    ''' <summary>
    ''' Maps each tel to a clone of its ClassTaxiCallPhoneBlack. The Synchronized wrapper locks each
    ''' single call, but the Clear and refill loop in SetBlackPhoneList are separate calls, so a
    ''' concurrent reader can see a partly filled table.
    ''' </summary>
    Private blackPhoneHash As Hashtable
    Public Sub New()
        blackPhoneHash = System.Collections.Hashtable.Synchronized(New Hashtable)
    End Sub
    ''' <summary>
    ''' A Nothing list leaves the current table untouched. An empty list empties it.
    ''' </summary>
    Public Sub SetBlackPhoneList(bpl As List(Of ClassTaxiCallPhoneBlack))
        If bpl IsNot Nothing Then
            blackPhoneHash.Clear()
            For Each BPhone As ClassTaxiCallPhoneBlack In bpl
                ' A Nothing tel throws, which leaves the table only partly filled; a duplicate tel
                ' keeps the last. Clones are stored so later edits to the passed list do not change
                ' the table.
                blackPhoneHash.Item(BPhone.tel) = BPhone.Clone
            Next
        End If
    End Sub
    Public Function IsBlackPhone(phoneNum As String) As Boolean
        ' The Hashtable returns Nothing for an absent key, so a miss gives False. The key must
        ' match the stored tel exactly, because no trimming happens here. A Nothing phoneNum makes
        ' the Hashtable throw.
        Dim ret As ClassTaxiCallPhoneBlack = blackPhoneHash(phoneNum)
        If ret Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Deletes by t.id only and ignores the other fields of t. The result is SqlExecuteNonQuery's
    ''' return, or -1 after a logged failure, including a failure to open the connection.
    ''' </summary>
    Public Function Delete(dbStr As String, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Delete
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.Delete(sqlConn, t)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Delete")
        End Try
        Return -1
    End Function

    Public Function Delete(sqlConn As SqlConnection, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Delete
        Try

            Dim s As String = "delete from TaxiCallPhoneBlack where id=" & t.id
            Return SqlExecuteNonQuery(sqlConn, s)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Delete")
        End Try
        Return -1
    End Function


    ''' <summary>
    ''' Treats its argument as the row id and delegates to DeleteByID.
    ''' </summary>
    Public Function DeleteByFlag(dbStr As String, id As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).DeleteByFlag
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.DeleteByID(sqlConn, id)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Delete")
        End Try
        Return -1
    End Function

    Public Function DeleteByID(sqlConn As SqlConnection, id As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).DeleteByFlag
        Try

            ' id is an Integer, so the concatenated text is always a plain number.
            Dim s As String = "delete from TaxiCallPhoneBlack where id=" & id
            Return SqlExecuteNonQuery(sqlConn, s)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Delete")
        End Try
        Return -1
    End Function

    Public Function GetClassByFlag(dbStr As String, flag As Integer) As ClassTaxiCallPhoneBlack Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetClassByFlag
        Return Nothing
    End Function

    Public Function GetClassByPhoneNum(dbStr As String, phoneNum As String) As ClassTaxiCallPhoneBlack Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetClassByFlag
        Try
            ' The connection is disposed when the Return leaves the Using block.
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetClassByPhoneNum(sqlConn, phoneNum)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetClassByPhoneNum")
        End Try
        Return Nothing

    End Function
    Public Function GetClassByFlagNotUse(sqlConn As SqlConnection, flag As Integer) As ClassTaxiCallPhoneBlack Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetClassByFlag
        Return Nothing
    End Function
    '根据电话查找一个
    Public Function GetClassByPhoneNum(sqlConn As SqlConnection, phoneNum As String) As ClassTaxiCallPhoneBlack Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetClassByFlag
        Try

            ' tel is passed as a parameter after Trim, which turns Nothing into an empty string.
            ' Only the first matching row is read, and when no row matches, execution falls
            ' through to Nothing.
            Dim s As String = "select * from TaxiCallPhoneBlack where tel=@tel"

            Using cmd As New SqlCommand(s, sqlConn)
                cmd.Parameters.AddWithValue("@tel", Trim(phoneNum))
                Using r = cmd.ExecuteReader()
                    While r.Read
                        Return GetClassFromReader(r)
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetClassByPhoneNum")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Columns are converted by late binding. A DBNull in any read column fails conversion, so the
    ''' row yields Nothing after a log entry instead of a partial object. reason and tel are
    ''' trimmed, matching the trimmed values Insert writes.
    ''' </summary>
    Public Function GetClassFromReader(r As SqlDataReader) As ClassTaxiCallPhoneBlack
        Try

            Dim bp As New ClassTaxiCallPhoneBlack
            With bp
                .createDate = r("createDate")
                .id = r("id")
                .oprUser = r("oprUser")
                .reason = Trim(r("reason"))
                .tel = Trim(r("tel"))
            End With
            Return bp
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetClassFromReader")
        End Try
        Return Nothing

    End Function

    Public Function GetListByFlag(dbStr As String, flag As String) As List(Of ClassTaxiCallPhoneBlack) Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetListByFlag
        Return Nothing
    End Function

    Public Function GetList(dbStr As String) As List(Of ClassTaxiCallPhoneBlack)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetList(sqlConn)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetList")
        End Try
        Return Nothing
    End Function

    '全部的
    Public Function GetList(sqlConn As SqlConnection) As List(Of ClassTaxiCallPhoneBlack)
        Try

            ' Reads every row and skips rows that GetClassFromReader rejects. The list can
            ' therefore be shorter than the table, and it is empty rather than Nothing when no
            ' rows come back.
            Dim s As String = "select * from TaxiCallPhoneBlack "

            Using r = SqlGetReader(sqlConn, s, "GetList")
                Dim bl As New List(Of ClassTaxiCallPhoneBlack)

                While r.Read
                    Dim tt = GetClassFromReader(r)
                    If tt IsNot Nothing Then
                        bl.Add(tt)
                    End If
                End While
                Return bl
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetList")
        End Try
        Return Nothing
    End Function

    Public Function GetListByCsn(dbStr As String, csn As Integer) As List(Of ClassTaxiCallPhoneBlack) Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetListByFlag
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.GetListByCsn(sqlConn, csn)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetListByCsn")
        End Try
        Return Nothing
    End Function

    Public Function GetListByCsn(sqlConn As SqlConnection, csn As Integer) As List(Of ClassTaxiCallPhoneBlack) Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetListByFlag
        Try

            ' Matches rows whose oprUser equals csn. Because csn is an Integer, the concatenated
            ' text is always numeric.
            Dim s As String = "select * from TaxiCallPhoneBlack where oprUser=" & csn

            Using r = SqlGetReader(sqlConn, s, "GetListByCsn")
                Dim tcfl As New List(Of ClassTaxiCallPhoneBlack)

                While r.Read
                    Dim tt = GetClassFromReader(r)
                    If tt IsNot Nothing Then
                        tcfl.Add(tt)
                    End If
                End While
                Return tcfl
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "GetListByCsn")
        End Try
        Return Nothing
    End Function


    Public Function GetListByFlagNotUse(sqlConn As SqlConnection, flag As String) As List(Of ClassTaxiCallPhoneBlack) Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).GetListByFlag
        Return Nothing
    End Function


    Public Function Insert(dbStr As String, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Insert
        Try

            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Me.Insert(sqlConn, t)

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Insert")
        End Try
        Return -1
    End Function

    Public Function Insert(sqlConn As SqlConnection, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Insert
        Try

            With t
                ' The table is named with database and schema, so the insert goes there whatever
                ' database the connection opened. oprUser is concatenated as a number, while tel
                ' and reason are trimmed parameters.
                Dim s As String = "INSERT INTO [serverdatanew].[dbo].[TaxiCallPhoneBlack]  " _
                   & "([tel]           ,[createDate]           ,[oprUser]           ,[reason]) " _
                   & " VALUES " _
                   & "(@tel,@createDate," & .oprUser & ",@reason  )"

                Using cmd As New SqlCommand(s, sqlConn)
                    cmd.Parameters.AddWithValue("@tel", Trim(.tel))
                    ' createDate is always the current time, not t.createDate. t.id is neither
                    ' read nor set, and the function returns the affected row count.
                    cmd.Parameters.AddWithValue("@createDate", Now)
                    cmd.Parameters.AddWithValue("@reason", Trim(.reason))
                    Return cmd.ExecuteNonQuery()
                End Using

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallPhoneBlackManager_ " & "Insert")
        End Try
        Return -1
    End Function


    Public Function Update(dbStr As String, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Update

    End Function

    Public Function UpdateNotUse(sqlConn As SqlConnection, t As ClassTaxiCallPhoneBlack) As Integer Implements InterfaceSqlCommon(Of ClassTaxiCallPhoneBlack).Update

    End Function
End Class

Public Class ClassTaxiCallPhoneBlack
    ''' <summary>
    ''' The row key that Delete matches on.
    ''' </summary>
    Public Property id As Integer
    Public Property tel As String
    Public Property createDate As Date = Now
    Public Property oprUser As Integer
    Public Property reason As String
    ''' <summary>
    ''' MemberwiseClone copies all five properties. They are value types or immutable strings, so
    ''' the copy shares nothing that can change.
    ''' </summary>
    Public Function Clone() As ClassTaxiCallPhoneBlack
        Return CType(Me.MemberwiseClone(), ClassTaxiCallPhoneBlack)
    End Function
End Class
