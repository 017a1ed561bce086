Imports System.Data.SqlClient
Imports WindowsControlLibrary.ZenriRen

''' <summary>
''' Reads and writes HistoryRoadInfo rows. Each operation comes in two forms: one takes a connection
''' string, opens a connection, calls the other form and disposes it; the other takes an open
''' SqlConnection that stays the caller's to close. Both log any exception and return Nothing, or -1
''' for Insert, instead of throwing.
''' </summary>
Public Class ClassHistoryRoadInfoManager

    ''' <summary>
    ''' The connection is disposed as the Return leaves the Using block, after the list is fully
    ''' built.
    ''' </summary>
    Public Function GetListByDepDes(ByVal dbStr As String, ByVal departure As String, ByVal destination As String, ByVal categoryType As EnumZenriRenCategoryType) As List(Of ClassHistoryRoadInfo)
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByDepDes(sqlConn, departure, destination, categoryType)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_GetListByDepDes")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rows whose departure and destination match exactly and whose category_type equals the enum's
    ''' integer value. An empty list means no match while Nothing means a failure; rows come in
    ''' server order because the query has no order by.
    ''' </summary>
    Public Function GetListByDepDes(ByVal sqlConn As SqlConnection, ByVal departure As String, ByVal destination As String, ByVal categoryType As EnumZenriRenCategoryType) As List(Of ClassHistoryRoadInfo)
        Try
            Using cmd As New SqlCommand("select * from HistoryRoadInfo where departure=@departure and destination=@destination and category_type=@category_type", sqlConn)
                cmd.Parameters.AddWithValue("@departure", departure)
                cmd.Parameters.AddWithValue("@destination", destination)
                cmd.Parameters.AddWithValue("@category_type", CInt(categoryType))
                Using r As SqlDataReader = cmd.ExecuteReader
                    Dim l As New List(Of ClassHistoryRoadInfo)
                    Do While r.Read
                        l.Add(GetClassFromReader(r))
                    Loop
                    Return l
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_GetListByDepDes")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup below; Nothing on failure.
    ''' </summary>
    Public Function GetClassByRoadNameTidVehicleno(ByVal dbStr As String, ByVal callIndex As Integer, ByVal callPhone As String, ByVal terminalid As String) As ClassHistoryRoadInfo
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByRoadNameTidVehicleno(sqlConn, callIndex, callPhone, terminalid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_GetClassByRoadNameTidVehicleno")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Newest row by createDate for this terminal whose roadName ends in "-callIndex-callPhone":
    ''' callIndex 3 and callPhone "555" build the pattern "%-3-555", matching any roadName ending in
    ''' -3-555. Nothing when no row matches or on error.
    ''' </summary>
    Public Function GetClassByRoadNameTidVehicleno(ByVal sqlConn As SqlConnection, ByVal callIndex As Integer, ByVal callPhone As String, ByVal terminalid As String) As ClassHistoryRoadInfo
        Try
            Using cmd As New SqlCommand("select top 1 * from HistoryRoadInfo where roadName like @roadName and terminalid=@terminalid order by createDate desc", sqlConn)
                cmd.Parameters.AddWithValue("@roadName", "%-" & callIndex & "-" & callPhone)
                cmd.Parameters.AddWithValue("@terminalid", terminalid)
                Using r As SqlDataReader = cmd.ExecuteReader
                    If r.Read Then Return GetClassFromReader(r)
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_GetClassByRoadNameTidVehicleno")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the affected row count, or -1 when opening or inserting fails.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassHistoryRoadInfo) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' sn is left out of the column list, so its value comes from the database; the result is the
    ''' affected row count, normally 1.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassHistoryRoadInfo) As Integer
        Try
            Using cmd As New SqlCommand("insert into HistoryRoadInfo (roadName, departure, destination, distance, duration, startDate, endDate, createDate, roadPoints, terminalid, vehicleno, send_Company, distanceInPrice, set_Price, goods_name, goods_description, details, category_type, isBest) values (@roadName, @departure, @destination, @distance, @duration, @startDate, @endDate, @createDate, @roadPoints, @terminalid, @vehicleno, @send_Company, @distanceInPrice, @set_Price, @goods_name, @goods_description, @details, @category_type, @isBest)", sqlConn)
                With cmd.Parameters
                    .AddWithValue("@roadName", t.roadName)
                    .AddWithValue("@departure", t.departure)
                    .AddWithValue("@destination", t.destination)
                    .AddWithValue("@distance", t.distance)
                    .AddWithValue("@duration", t.duration)
                    .AddWithValue("@startDate", t.startDate)
                    .AddWithValue("@endDate", t.endDate)
                    .AddWithValue("@createDate", t.createDate)
                    ' Typed as VarBinary with size -1 (max) so point data of any length fits; a
                    ' Nothing roadPoints is sent as an empty array rather than NULL.
                    .Add("@roadPoints", SqlDbType.VarBinary, -1).Value = If(t.roadPoints, New Byte() {})
                    .AddWithValue("@terminalid", t.terminalid)
                    .AddWithValue("@vehicleno", t.vehicleno)
                    .AddWithValue("@send_Company", t.send_Company)
                    .AddWithValue("@distanceInPrice", t.distanceInPrice)
                    .AddWithValue("@set_Price", t.set_Price)
                    .AddWithValue("@goods_name", t.goods_name)
                    .AddWithValue("@goods_description", t.goods_description)
                    .AddWithValue("@details", t.details)
                    .AddWithValue("@category_type", t.category_type)
                    .AddWithValue("@isBest", t.isBest)
                End With
                Return cmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHistoryRoadInfoManager_Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Maps the reader's current row by column name, so the query feeding it must return every
    ''' column read here; select * in both queries covers that.
    ''' </summary>
    Private Function GetClassFromReader(ByVal r As SqlDataReader) As ClassHistoryRoadInfo
        Dim t As New ClassHistoryRoadInfo
        With t
            .sn = isIntDbNull(r, "sn")
            .roadName = isStrDbNull(r, "roadName")
            .departure = isStrDbNull(r, "departure")
            .destination = isStrDbNull(r, "destination")
            ' distance and distanceInPrice are read as Decimal and converted to Double to match
            ' the property types.
            .distance = CDbl(isDecimalDbNull(r, "distance"))
            .duration = isIntDbNull(r, "duration")
            .startDate = isDateDbNull(r, "startDate")
            .endDate = isDateDbNull(r, "endDate")
            .createDate = isDateDbNull(r, "createDate")
            ' A NULL column keeps the empty-array default instead of setting Nothing.
            If Not IsDBNull(r("roadPoints")) Then .roadPoints = CType(r("roadPoints"), Byte())
            .terminalid = isStrDbNull(r, "terminalid")
            .vehicleno = isStrDbNull(r, "vehicleno")
            .send_Company = isStrDbNull(r, "send_Company")
            .distanceInPrice = CDbl(isDecimalDbNull(r, "distanceInPrice"))
            .set_Price = isDecimalDbNull(r, "set_Price")
            .goods_name = isStrDbNull(r, "goods_name")
            .goods_description = isStrDbNull(r, "goods_description")
            .details = isStrDbNull(r, "details")
            .category_type = isIntDbNull(r, "category_type")
            .isBest = isIntDbNull(r, "isBest")
        End With
        Return t
    End Function
End Class
