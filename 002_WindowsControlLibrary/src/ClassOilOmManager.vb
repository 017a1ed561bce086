' Converts a sensor reading (om) into an oil fraction using calibration tables of (om, oil)
' points, and reads and writes those tables in the SQL Server tables OilOmType, OilOm and
' oilOmTmp. Reader mappers turn rows into ClassOilOm objects. SynOilOm, SynOilOmByVsn and
' BatchSynOilOm copy each row's OilOmList into the shared in-memory hashtable keyed by (vsn,
' sensor type), and GetOil interpolates against that cache, so a sync must run first or GetOil
' returns -1. Database methods come in pairs, where the connection-string overload opens and
' disposes a connection and then calls the SqlConnection overload. Exceptions are logged through
' My.Application.Log and turned into -1 or Nothing.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.IO
Public Class ClassOilOmManager
    ''' <summary>
    ''' Cache of calibration tables, keyed by KeyValuePair(Of Integer, Byte) of (vsn, sensor type)
    ''' and holding ClassOilOm values; BatchSynOilOm writes it, and GetOil and GetOilOmCount read
    ''' it.
    ''' </summary>
    Private oilOm As Hashtable


    Public Sub New()
        ' The synchronized wrapper serializes each single Hashtable call, so reads and writes can
        ' come from different threads.
        oilOm = Hashtable.Synchronized(New Hashtable)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return Replace(value, "'", "''")
    End Function

#Region "delete table OilOmTypes"
    ''' <summary>
    ''' Connection-string overload: opens its own connection, delegates, and lets Using close the
    ''' connection even when the inner call returns early.
    ''' </summary>
    Public Function DeleteOilType(dbStr As String, ot As ClassOilOm) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return DeleteOilType(sqlConn, ot)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteOilType")
        End Try
    End Function
    Public Function DeleteOilType(sqlConn As SqlConnection, ot As ClassOilOm) As Integer
        Try
            ' Deletes every OilOmType row whose vehicleType equals the trimmed type, so duplicates
            ' of one type are all removed.
            Dim sqlStr As String = "delete from  OilOmType  where  vehicleType ='" & SqlText(Trim(ot.VehicleType)) & "'"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteOilType")
        End Try
    End Function
#End Region

#Region "update table OilOmTypes"

    Public Function UpdateOilType(dbStr As String, ot As ClassOilOm) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return UpdateOilType(sqlConn, ot)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateOilType")
        End Try
        Return -1
    End Function
    Public Function UpdateOilType(sqlConn As SqlConnection, ot As ClassOilOm) As Integer
        Try
            ' An empty vehicle type or oil string returns -1 without touching the database; a
            ' Nothing value throws here and also ends as -1 through the catch.
            If ot.VehicleType.Length = 0 Then Return -1
            If ot.OilOmStr.Length = 0 Then Return -1
            Dim sqlStr As String
            ' The oilOm column gets the trimmed string, while oilOm1 gets the string exactly as
            ' given.
            sqlStr = "UPDATE OilOmType SET oilOm ='" & SqlText(Trim(ot.OilOmStr)) & "', oilOm1 ='" & SqlText(ot.OilOmStr) & "' where  vehicleType ='" & SqlText(Trim(ot.VehicleType)) & "'"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateOilType")
        End Try
        Return -1
    End Function
#End Region

#Region "insert into table OilOmTypes"
    Public Function InsertOilType(dbStr As String, ot As ClassOilOm) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return InsertOilType(sqlConn, ot)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertOilType")
        End Try
        Return -1
    End Function
    Public Function InsertOilType(sqlConn As SqlConnection, ot As ClassOilOm) As Integer
        Try
            If ot.VehicleType.Length = 0 Then Return -1
            If ot.OilOmStr.Length = 0 Then Return -1
            Dim sqlStr As String
            ' Both oilOm and oilOm1 receive the same trimmed string on insert.
            sqlStr = "INSERT INTO OilOmType (oilOm, vehicleType, oilOm1) " & _
                      " VALUES ('" & SqlText(Trim(ot.OilOmStr)) & "','" & _
                      SqlText(Trim(ot.VehicleType)) & "','" & _
                      SqlText(Trim(ot.OilOmStr)) & "')"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertOilType")
        End Try
        Return -1
    End Function
#End Region

#Region " select table OilOmTypes by vehicleType"
    Public Function GetOilTypeList(dbStr As String, ot As String) As ClassOilOm
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOilTypeList(sqlConn, ot)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilTypeList")
        End Try
        Return Nothing
    End Function
    Public Function GetOilTypeList(sqlConn As SqlConnection, ot As String) As ClassOilOm
        Try
            Dim sqlStr As String
            ' The vehicle type is matched exactly and is not trimmed here, unlike the insert and
            ' update paths.
            sqlStr = "select * from OilOmType where vehicleType='" & SqlText(ot) & "'"

            ' Returns the first row that maps successfully; rows whose mapping fails come back as
            ' Nothing and are skipped, and no match gives Nothing.
            Using rd As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetOilTypeList")
                While rd.Read
                    Dim oilOm As ClassOilOm = GetOilOmTypeFromDataReader(rd)
                    If Not oilOm Is Nothing Then
                        Return oilOm
                    End If
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilTypeList")
        End Try
        Return Nothing
    End Function
#End Region

#Region " select all table OilOmTypes"

    Public Function GetOilTypeList(dbStr As String) As List(Of ClassOilOm)
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOilTypeList(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilTypeList")
        End Try
        Return Nothing
    End Function
    Public Function GetOilTypeList(sqlConn As SqlConnection) As List(Of ClassOilOm)
        Try
            Dim sqlStr As String
            sqlStr = "select * from OilOmType"
            ' An empty table yields an empty list, while a failure yields Nothing, so callers can
            ' tell the two apart.
            Dim list As New List(Of ClassOilOm)
            Using rd As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetOilTypeList")
                While rd.Read
                    Dim oilOm As ClassOilOm = GetOilOmTypeFromDataReader(rd)
                    If Not oilOm Is Nothing Then
                        list.Add(oilOm)
                    End If
                End While
            End Using
            Return list
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilTypeList")
        End Try
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Reads the oilOm, vehicleType and sensorType columns; a missing column or a value that cannot
    ''' be converted is logged, and Nothing is returned for the callers to skip.
    ''' </summary>
    Public Function GetOilOmTypeFromDataReader(r As SqlDataReader) As ClassOilOm
        Try
            Dim om As New ClassOilOm
            With om
                .OilOmStr = r("oilOm")
                .VehicleType = r("vehicleType")
                .sensorType = r("sensorType")
            End With
            Return om
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmTypeFromDataReader")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Number of (vsn, sensor type) tables currently cached.
    ''' </summary>
    Public Function GetOilOmCount() As Integer
        Return oilOm.Count
    End Function
    ''' <summary>
    ''' Returns oil as a fraction of the table's largest oil value, rounded to four places. When om
    ''' lies outside the table it returns 0 or 1 depending on slope direction. It returns -1 when no
    ''' table is cached or a calculation fails. minOil and maxOil are set only on the interpolation
    ''' path.
    ''' </summary>
    Public Function GetOil(vsn As Integer, om As Decimal, sensorType As EnumSensorType, ByRef minOil As Decimal, ByRef maxOil As Decimal) As Decimal
        Try
            ' The key must be built with the same Integer and Byte types that BatchSynOilOm uses,
            ' because the Hashtable compares KeyValuePair values field by field.
            Dim oilOmKey As New KeyValuePair(Of Integer, Byte)(vsn, sensorType)
            Dim obj As ClassOilOm = oilOm(oilOmKey)
            If obj Is Nothing Then Return -1
            With obj
                ' Needs OilOmList sorted by om ascending, which BatchSynOilOm guarantees; -1 means
                ' om is outside every segment or the table has fewer than two points.
                Dim p As Integer = GetNearPoint(.OilOmList, om)  '在.oilOmlist中找到含有om的数据段
                If p = -1 Then
                    Dim minOm1, maxOm1 As KeyValuePair(Of Decimal, Decimal)
                    GetMinMaxOm(.OilOmList, minOm1, maxOm1)
                    ' Slope between the lowest-om and highest-om points gives the direction of the
                    ' whole table; a single-point table divides by zero here and ends in the catch
                    ' as -1.
                    Dim DeltaK As Decimal = (minOm1.Value - maxOm1.Value) / (minOm1.Key - maxOm1.Key)
                    ' With a rising slope, a reading above the highest om counts as full (1) and a
                    ' reading below the lowest counts as empty (0); a falling slope swaps the two.
                    If DeltaK >= 0 Then
                        If om > maxOm1.Key Then
                            Return 1
                        ElseIf om < minOm1.Key Then
                            Return 0
                        Else
                            Return -1
                        End If
                    Else
                        If om > maxOm1.Key Then
                            Return 0
                        ElseIf om < minOm1.Key Then
                            Return 1
                        Else
                            Return -1
                        End If

                    End If
                End If
                ' Straight-line interpolation through points p and p+1. With (100, 20) and (200,
                ' 60) and om = 150: k = (20-60)/(100-200) = 0.4, b = 20 - 0.4*100 = -20, oil = -20
                ' + 0.4*150 = 40.
                Dim deltaOil As Decimal = .OilOmList(p).Value - .OilOmList(p + 1).Value
                ' Two adjacent points with the same om make deltaOm zero, which throws, and the
                ' catch returns -1.
                Dim deltaOm As Decimal = .OilOmList(p).Key - .OilOmList(p + 1).Key
                Dim k As Decimal = deltaOil / deltaOm
                Dim b As Decimal = .OilOmList(p).Value - k * .OilOmList(p).Key

                Dim oil As Decimal = b + k * om
                ' maxOil is the largest oil value in the table; continuing the example with a
                ' maximum of 80, the result is 40/80 = 0.5.
                maxOil = GetMaxOil(.OilOmList, minOil)
                Dim result As Decimal = 0
                ' If no oil value is above zero, maxOil stays 0 and the result stays 0, which
                ' avoids dividing by zero.
                If maxOil > 0 Then
                    result = oil / maxOil
                End If
                ' Scales by 10000, rounds to a whole number and scales back, keeping four decimal
                ' places; for example 0.123456 becomes 0.1235.
                result = (Convert.ToInt64(result * 10000) / 10000)
                Return result
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOil" & ex.Message & "-" & vsn & "-" & om)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Scans every point once, returning the largest oil value (never below 0 because it starts at
    ''' 0) and setting minOil to the smallest value; minOil is left unchanged for an empty list.
    ''' </summary>
    Private Function GetMaxOil(omList As List(Of KeyValuePair(Of Decimal, Decimal)), ByRef minOil As Decimal) As Decimal
        Try
            Dim maxOil As Decimal = 0
            If omList.Count > 0 Then
                minOil = omList(0).Value
            End If
            For Each om As KeyValuePair(Of Decimal, Decimal) In omList
                If om.Value > maxOil Then
                    maxOil = om.Value
                End If
                If om.Value < minOil Then
                    minOil = om.Value
                End If
            Next
            Return maxOil
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetMaxOil" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Finds the points with the smallest and largest om key; an empty list throws at omList(0),
    ''' which is logged and leaves both outputs at their default (0, 0).
    ''' </summary>
    Private Sub GetMinMaxOm(omList As List(Of KeyValuePair(Of Decimal, Decimal)), ByRef minOilOm As KeyValuePair(Of Decimal, Decimal), ByRef maxOilOm As KeyValuePair(Of Decimal, Decimal))
        Try

            maxOilOm = omList(0)
            minOilOm = omList(0)
            For Each om As KeyValuePair(Of Decimal, Decimal) In omList
                If om.Key > maxOilOm.Key Then
                    maxOilOm = om
                End If
                If om.Key < minOilOm.Key Then
                    minOilOm = om
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetMaxOil" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Linear scan for the first segment i with key(i) &lt;= om &lt;= key(i+1). A reading equal to
    ''' an inner point's key matches the lower segment first; for example, keys 100, 200, 300 with
    ''' om = 200 return 0.
    ''' </summary>
    Private Function GetNearPoint(omList As List(Of KeyValuePair(Of Decimal, Decimal)), om As Decimal) As Integer
        Try
            Dim i As Integer = 0
            While i < omList.Count - 1
                If omList(i).Key <= om And omList(i + 1).Key >= om Then
                    Return i
                End If
                i += 1
            End While
            Return -1
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetNearPoint" & ex.Message)
        End Try
        Return -1
    End Function

#Region "  表oilom"
    ''' <summary>
    ''' Reloads from OilOm only the rows of one vsn and replaces their cached tables, one per sensor
    ''' type; other vehicles' entries are left as they are.
    ''' </summary>
    Public Sub SynOilOmByVsn(myConn As SqlConnection, vsn As Integer)
        Try
            Dim oilList As List(Of ClassOilOm) = GetOilOmFromDBByVsn(myConn, vsn)
            If Not oilList Is Nothing Then
                For Each oil As ClassOilOm In oilList
                    BatchSynOilOm(oil.Vsn, oil.OilOmList, oil.sensorType)
                Next
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SynOilOm4")
        End Try

    End Sub
#Region "  表oilom 中数据"
    Public Function InsertOilOmByVsn(dbStr As String, vsn As Integer, oilOm As String, VehicleType As String, Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return InsertOilOmByVsn(sqlConn, vsn, oilOm, VehicleType, sensorType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertOilOmByVsn")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' The sensor type enum is concatenated as its numeric value; the vehicle type is trimmed but
    ''' the oil string is stored exactly as given.
    ''' </summary>
    Public Function InsertOilOmByVsn(myconn As SqlConnection, vsn As Integer, oilOm As String, VehicleType As String, Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As Integer
        Try
            Dim sqlStr As String
            sqlStr = "INSERT INTO OilOm (vsn, oilOm, VehicleType, sensorType) VALUES (" & vsn & ",'" & SqlText(oilOm) & "', '" & SqlText(Trim(VehicleType)) & "'," & sensorType & ")"
            Return SqlExecuteNonQuery(myconn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "InsertOilOmByVsn")
        End Try
        Return -1
    End Function
    Public Function GetOilOmByVsn(dbStr As String, vsn As Integer, oilOm As String, Optional VehicleType As String = "", Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As ClassOilOm
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOilOmByVsn(sqlConn, vsn, oilOm, VehicleType, sensorType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmByVsn")
        End Try
        Return Nothing
    End Function
    Public Function GetOilOmByVsn(myconn As SqlConnection, vsn As Integer, oilOm As String, Optional VehicleType As String = "", Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As ClassOilOm
        Try
            Dim sqlStr As String
            ' Rows are matched on vsn and sensor type only.
            sqlStr = "select * from  OilOm  WHERE  vsn = " & vsn & " and sensorType=" & sensorType
            Using rd As SqlDataReader = SqlGetReader(myconn, sqlStr, "GetOilOmByVsn")
                While rd.Read
                    ' Returns the first matching row and ends the loop; no row gives Nothing.
                    Return GetOilOmFromReader(rd)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmByVsn")
        End Try
        Return Nothing
    End Function
    Public Function UpdateOilOmByVsn(dbStr As String, vsn As Integer, oilOm As String, Optional VehicleType As String = "", Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return UpdateOilOmByVsn(sqlConn, vsn, oilOm, VehicleType, sensorType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateOilOmByVsn")
        End Try
        Return -1
    End Function
    Public Function UpdateOilOmByVsn(myconn As SqlConnection, vsn As Integer, oilOm As String, Optional VehicleType As String = "", Optional sensorType As EnumSensorType = EnumSensorType.一路油量传感器) As Integer

        Try
            Dim sqlStr As String
            sqlStr = "UPDATE OilOm SET  oilOm = '" & SqlText(oilOm) & "', VehicleType='" & SqlText(Trim(VehicleType)) & "' WHERE  vsn = " & vsn & " and sensorType=" & sensorType
            ' An empty vehicle type switches to a statement that leaves the stored VehicleType
            ' unchanged and updates only oilOm.
            If VehicleType.Length = 0 Then
                sqlStr = "UPDATE OilOm SET  oilOm = '" & SqlText(oilOm) & "' WHERE  vsn = " & vsn & " and sensorType=" & sensorType
            End If
            Return SqlExecuteNonQuery(myconn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateOilOmByVsn")
        End Try
        Return -1
    End Function
#End Region
#Region "  表oilomtmp 中数据"
    Public Function DeleteOilOmFromDBTmp(dbStr As String) As Integer
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return DeleteOilOmFromDBTmp(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteOilOmFromDBTmp")
        End Try
        Return -1
    End Function
    Public Function DeleteOilOmFromDBTmp(myConn As SqlConnection) As Integer

        Try
            Dim sqlStr As String
            ' Truncate empties the whole staging table, not only the rows of one vsn.
            sqlStr = "truncate table oilOmTmp "
            Return SqlExecuteNonQuery(myConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "DeleteOilOmFromDBTmp")
        End Try
        Return -1
    End Function

    Public Function GetOilOmFromDBTmp(dbStr As String) As List(Of ClassOilOm)
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOilOmFromDBTmp(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmFromDBTmp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' get list from oilomTmp 最新添加的数据
    ''' </summary>
    Public Function GetOilOmFromDBTmp(myConn As SqlConnection) As List(Of ClassOilOm)
        Try
            Dim sqlStr As String
            ' Reads every staging row; each row's oprState is copied onto DBOprState so callers
            ' can see which database operation produced it.
            sqlStr = "SELECT vsn, oilOm, oprState, sensorType FROM oilOmTmp "

            Using rd As SqlDataReader = SqlGetReader(myConn, sqlStr, "GetOilOmFromDBTmp")
                ' SqlGetReader can hand back Nothing, which is passed on as Nothing instead of an
                ' empty list.
                If rd Is Nothing Then
                    Return Nothing
                End If
                Dim oilList As New List(Of ClassOilOm)
                While rd.Read
                    Dim oil As ClassOilOm = GetOilOmTmpFromReader(rd)
                    If Not oil Is Nothing Then
                        oil.DBOprState = rd("oprState")
                        oilList.Add(oil)
                    End If
                End While
                Return oilList
            End Using
        Catch ex As Exception

            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmFromDBTmp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a staging row; only oilOm, vsn and sensorType are read, because the staging query
    ''' selects no VehicleType or createDate.
    ''' </summary>
    Public Function GetOilOmTmpFromReader(r As SqlDataReader) As ClassOilOm
        Try
            Dim om As New ClassOilOm
            With om
                .OilOmStr = r("oilOm")
                .Vsn = r("vsn")
                .sensorType = r("sensorType")
            End With
            Return om
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmFromReader")
        End Try
        Return Nothing
    End Function
#End Region

    Public Function GetOilOmFromDBByVsn(dbStr As String, vsn As Integer) As List(Of ClassOilOm)
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetOilOmFromDBByVsn(sqlConn, vsn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmFromDBByVsn")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' get from DB by vsn
    ''' </summary>
    Public Function GetOilOmFromDBByVsn(myConn As SqlConnection, vsn As Integer) As List(Of ClassOilOm)
        Try
            Dim sqlStr As String
            ' Returns every OilOm row for the vsn, one per sensor type stored, and an empty list
            ' when there are none.
            sqlStr = "SELECT * FROM OilOm where vsn=" & vsn
            Using rd As SqlDataReader = SqlGetReader(myConn, sqlStr, "GetOilOmFromDBByVsn")
                If rd Is Nothing Then
                    Return Nothing
                End If
                Dim oilList As New List(Of ClassOilOm)
                While rd.Read
                    Dim oil As ClassOilOm = GetOilOmFromReader(rd)
                    If Not oil Is Nothing Then
                        oilList.Add(oil)
                    End If
                End While
                Return oilList
            End Using
        Catch ex As Exception

            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SynOilOm4")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a full OilOm row, including VehicleType and createDate, which queries that select all
    ''' columns provide.
    ''' </summary>
    Public Function GetOilOmFromReader(r As SqlDataReader) As ClassOilOm
        Try
            Dim om As New ClassOilOm
            With om
                .OilOmStr = r("oilOm")
                .Vsn = r("vsn")
                .VehicleType = r("VehicleType")
                .sensorType = r("sensorType")
                .createDate = r("createDate")
            End With
            Return om
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOilOmFromReader")
        End Try
        Return Nothing
    End Function
    Public Function GetAllOilOmFromDB(dbStr As String) As List(Of ClassOilOm)
        Try
            Using sqlConn = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetAllOilOmFromDB(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllOilOmFromDB")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads every calibration row; SynOilOm uses it to rebuild the whole cache.
    ''' </summary>
    Public Function GetAllOilOmFromDB(myConn As SqlConnection) As List(Of ClassOilOm)
        Try
            Dim sqlStr As String
            sqlStr = "SELECT * FROM OilOm"
            Using rd As SqlDataReader = SqlGetReader(myConn, sqlStr, "GetAllOilOmFromDB")
                If rd Is Nothing Then
                    Return Nothing
                End If
                Dim oilList As New List(Of ClassOilOm)
                While rd.Read
                    Dim oil As ClassOilOm = GetOilOmFromReader(rd)
                    If Not oil Is Nothing Then
                        oilList.Add(oil)
                    End If
                End While
                Return oilList
            End Using
        Catch ex As Exception

            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAllOilOmFromDB")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Caches each row's table under (vsn, sensor type), replacing existing entries; cached keys
    ''' with no matching row stay in the cache.
    ''' </summary>
    Public Sub SynOilOm(myConn As SqlConnection)
        Try
            Dim oilList As List(Of ClassOilOm) = GetAllOilOmFromDB(myConn)
            If Not oilList Is Nothing Then
                For Each oil As ClassOilOm In oilList
                    With oil
                        BatchSynOilOm(.Vsn, .OilOmList, .sensorType)
                    End With

                Next
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "synOilOm" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sorts the caller's list in place by om ascending, which GetNearPoint depends on, and then
    ''' stores a fresh ClassOilOm under (vsn, sensor type). The default sensor type applies only
    ''' when the caller passes none.
    ''' </summary>
    Public Sub BatchSynOilOm(vsn As Integer, oOlist As List(Of KeyValuePair(Of Decimal, Decimal)), Optional SensorType As EnumSensorType = EnumSensorType.所有油量传感器)
        Try
            Dim om As New ClassOilOm
            With om
                .Vsn = vsn
                oOlist.Sort(Function(a, b) a.Key.CompareTo(b.Key))

                .OilOmList = oOlist
                .sensorType = SensorType
                ' The sensor type narrows to Byte so the key matches the one GetOil builds.
                Dim oilOmKey As New KeyValuePair(Of Integer, Byte)(vsn, SensorType)
                ' Replaces an existing entry or adds a new one, so syncing the same vsn and sensor
                ' type twice keeps only the latest table.
                If oilOm.ContainsKey(oilOmKey) Then
                    oilOm(oilOmKey) = om
                Else
                    oilOm.Add(oilOmKey, om)
                End If

            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SynOilOm2" & ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' 单台车辆油量其他处理结果表
    ''' </summary>
    ''' <param name="sr">文件头：油量处理开始车辆对应的vsn;油量处理结束车辆对应的vsn
    '''  端子1车辆对应的vsn/油量最大值
    '''    油量，OM对
    '''    文件尾：端子1车辆对应的vsn /油量最大值
    ''' </param>
    Public Function GetFromStreamReader(sr As IO.StreamReader, ByRef unformatStr As String) As List(Of ClassOilOm)
        Try
            Dim linecount As Integer = 0
            Dim om As New ClassOilOm
            ' Parsing is delegated to ClassOilOm.BatchFromTxt on a throwaway instance, and
            ' unformatStr is passed on by reference for it to fill.
            Return om.BatchFromTxt(sr, unformatStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetFromStreamReader")
        End Try
        Return Nothing
    End Function
    Public Function GetFromTxtFile(fileName As String, ByRef unformatStr As String) As List(Of ClassOilOm)
        Try
            With My.Computer.FileSystem
                ' A missing file returns Nothing without opening a reader; otherwise Using closes
                ' the reader after parsing.
                If .FileExists(fileName) Then
                    Using sr = .OpenTextFileReader(fileName)

                        Return GetFromStreamReader(sr, unformatStr)

                    End Using
                End If
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetFromTxtFile")
        End Try
        Return Nothing
    End Function
End Class
