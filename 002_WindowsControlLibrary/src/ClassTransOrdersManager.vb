' Reads and writes transport order rows in SQL Server as ClassTransOrders objects. Most operations
' come in two overloads. One takes a connection string, opens and disposes its own SqlConnection
' and delegates to the other, which works on a caller's open connection so several calls can share
' it. Queries are built as text with trimmed, quote-doubled values, passed to SqlGetReader or
' SqlExecuteNonQuery, and each row is mapped by GetClassFromReader. Failures are logged and
' returned as Nothing or -1, except Insert on a connection, which rethrows.
Imports System.Data.SqlClient
Public Class ClassTransOrdersManager
    Implements InterfaceSqlCommon(Of ClassTransOrders)

    Public Sub New()

    End Sub

    Public Function Delete(ByVal dbStr As String, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Delete

    End Function

    Public Function Delete(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Delete

    End Function

    Public Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).DeleteByFlag

    End Function

    Public Function DeleteByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As Integer) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).DeleteByFlag

    End Function

    Public Function GetClassByFlag(ByVal dbStr As String, ByVal flag As Integer) As ClassTransOrders Implements InterfaceSqlCommon(Of ClassTransOrders).GetClassByFlag

        Return Nothing
    End Function

    ''' <summary>
    ''' The Using block closes the connection as the Return leaves, after the list is fully built. A
    ''' failure to open the connection is logged here and also yields Nothing.
    ''' </summary>
    Public Function GetListFromTemp(ByVal dbStr As String) As List(Of ClassTransOrders)
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListFromTemp(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListFromTemp")
        End Try
        Return Nothing
    End Function
    Public Function GetListFromTemp(ByVal sqlConn As SqlConnection) As List(Of ClassTransOrders)
        Try

            ' The staging table transOrdersTemp carries an extra oprState column that
            ' GetClassFromReader does not read, so it is copied below.
            Dim sqlStr = "select * from transOrdersTemp"
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlStr, "GetListFromTemp")

                Dim t As New List(Of ClassTransOrders)
                Dim dt As ClassTransOrders
                While r.Read

                    dt = GetClassFromReader(r)
                    ' Rows GetClassFromReader could not map come back as Nothing and are skipped,
                    ' so the list can hold fewer items than the table has rows.
                    If Not dt Is Nothing Then
                        ' The Object is converted implicitly to the enum; a NULL or unconvertible
                        ' value throws here, abandons the whole list and makes the method return
                        ' Nothing.
                        dt.oprState = r("oprState")
                        t.Add(dt)
                    End If
                End While

                ' An empty temp table gives an empty list, not Nothing; Nothing always means an
                ' error was logged.
                Return t

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListFromTemp")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Empties transOrdersTemp on the caller's open connection and returns whatever
    ''' SqlExecuteNonQuery reports, or -1 after logging an exception.
    ''' </summary>
    Public Function TruncateTmp(ByVal sqlConn As System.Data.SqlClient.SqlConnection) As Integer
        Try

            Dim sqlStr = "truncate table transOrdersTemp"
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TruncateTmp")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Opens and disposes its own connection around the truncate; an open failure also gives -1.
    ''' </summary>
    Public Function TruncateTmp(ByVal dbStr As String) As Integer
        Try
            Using conn As New SqlConnection(dbStr)
                conn.Open()
                Return TruncateTmp(conn)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TruncateTmp")
        End Try
        Return -1
    End Function
    Public Function GetClassByOrderNo(ByVal dbStr As String, ByVal orderNo As String) As ClassTransOrders
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByOrderNo(sqlConn, orderNo)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByOrderNo")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Being Private, it is reachable only through an InterfaceSqlCommon reference, where it routes
    ''' the string-flag GetClassByFlag to the order-number lookup.
    ''' </summary>
    Private Function GetClassByFlag1(ByVal dbStr As String, ByVal orderNo As String) As ClassTransOrders Implements InterfaceSqlCommon(Of ClassTransOrders).GetClassByFlag
        Return GetClassByOrderNo(dbStr, orderNo)
    End Function
    Public Function GetClassByOrderNo(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal orderNo As String) As ClassTransOrders
        Try
            ' Trimming and then doubling single quotes keeps the value inside the SQL literal; an
            ' input of " A'1 " becomes where orderNo='A''1'.
            Dim sqlStr = "select * from transOrders where orderNo='" & Replace(Trim(orderNo), "'", "''") & "'"
            Using re = SqlGetReader(sqlConn, sqlStr, "GetClassByOrderNo")
                ' The loop body returns on the first row, so at most one order is mapped even if
                ' orderNo repeats. No row falls through to Nothing, the same value an error gives,
                ' so callers cannot tell the two apart.
                While re.Read
                    Return GetClassFromReader(re)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetClassByOrderNo")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Interface-only route for the connection form of the string-flag GetClassByFlag.
    ''' </summary>
    Private Function GetClassByFlag2(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal orderNo As String) As ClassTransOrders Implements InterfaceSqlCommon(Of ClassTransOrders).GetClassByFlag
        Return GetClassByOrderNo(sqlConn, orderNo)
    End Function
    Public Function GetLastTransOrdersByVehicleno(ByVal dbStr As String, ByVal vehicleNo As String) As ClassTransOrders
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetLastTransOrdersByVehicleno(sqlConn, vehicleNo)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastTransOrdersByVehicleno")
        End Try
        Return Nothing
    End Function
    Public Function GetLastTransOrdersByVehicleno(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal vehicleNo As String) As ClassTransOrders
        Try
            ' top 1 with order by createDate desc picks the vehicle's newest order; if two orders
            ' share the newest createDate, the server decides which one comes back.
            Dim sqlStr = "select top 1 * from transOrders where vehicleNo='" & Replace(Trim(vehicleNo), "'", "''") & "' order by createDate desc"
            Using re = SqlGetReader(sqlConn, sqlStr, "GetLastTransOrdersByVehicleno")
                ' Returns the first row only; a vehicle with no orders gives Nothing.
                While re.Read
                    Return GetClassFromReader(re)
                End While

            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLastTransOrdersByVehicleno")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As Integer) As ClassTransOrders Implements InterfaceSqlCommon(Of ClassTransOrders).GetClassByFlag

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the reader's current row, so the caller must already have called Read. The constructor
    ''' defaults are all overwritten and oprState is left unset. Each column is converted
    ''' implicitly, so a DBNull or wrong-typed value throws, is logged, and yields Nothing, which
    ''' the list readers skip.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As System.Data.SqlClient.SqlDataReader) As ClassTransOrders
        Try
            Dim t As New ClassTransOrders
            With t
                .createDate = r("createDate")
                .departAddr = r("departAddr")
                .destAddr = r("destAddr")
                .orderNo = r("orderNo")
                .sn = r("sn")
                .vehicleNo = r("vehicleNo")

            End With
            Return t
        Catch ex As Exception
         My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransOrdersManager_ GetClassFromReader")
        End Try
        Return Nothing


    End Function


    ''' <summary>
    ''' Opens a connection for the join query and disposes it after the list is returned.
    ''' </summary>
    Public Function GetListByVsn(ByVal dbStr As String, ByVal vsn As Integer) As System.Collections.Generic.List(Of ClassTransOrders)
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByVsn(sqlConn, vsn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByVsn")
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Interface-only route that treats GetListByFlag's integer flag as a vehicle serial.
    ''' </summary>
    Private Function GetListByFlag1(ByVal dbStr As String, ByVal vsn As Integer) As System.Collections.Generic.List(Of ClassTransOrders) Implements InterfaceSqlCommon(Of ClassTransOrders).GetListByFlag
        Return GetListByVsn(dbStr, vsn)

    End Function
    Public Function GetListByVsn(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal vsn As Integer) As System.Collections.Generic.List(Of ClassTransOrders)
        Try
            ' vsn is an Integer, so appending it adds only digits to the text. The join keeps
            ' orders whose vehicleNo matches a Vehicle row with that VehicleSN; vsn 7 returns
            ' every order of the vehicle whose VehicleSN is 7.
            Dim sqlStr = "SELECT     transOrders.*  FROM         transOrders INNER JOIN  Vehicle ON transOrders.vehicleNo = Vehicle.VehicleNO  where Vehicle.VehicleSN=" & vsn
            Dim t As New List(Of ClassTransOrders)
            ' The empty third argument is where the other callers pass their method name.
            Using r = SqlGetReader(sqlConn, sqlStr, "")
                While r.read
                    Dim ti = GetClassFromReader(r)
                    If Not ti Is Nothing Then
                        t.Add(ti)
                    End If

                End While

            End Using
            ' Returning after End Using disposes the reader first. No matches give an empty list,
            ' errors give Nothing.
            Return t

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetListByVsn")
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Connection form of the interface-only vehicle-serial route.
    ''' </summary>
    Private Function GetListByFlag2(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal vsn As Integer) As System.Collections.Generic.List(Of ClassTransOrders) Implements InterfaceSqlCommon(Of ClassTransOrders).GetListByFlag
        Return GetListByVsn(sqlConn, vsn)

    End Function
    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As String) As System.Collections.Generic.List(Of ClassTransOrders) Implements InterfaceSqlCommon(Of ClassTransOrders).GetListByFlag
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As String) As System.Collections.Generic.List(Of ClassTransOrders) Implements InterfaceSqlCommon(Of ClassTransOrders).GetListByFlag

        Return Nothing
    End Function

    ''' <summary>
    ''' Because the connection overload rethrows, its failure is logged twice, once there and once
    ''' here, and this overload then returns -1 instead of throwing.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Insert
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransOrdersManager_ Insert")
        End Try
        Return -1
    End Function

    Public Function Insert(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Insert
        Try
            Dim sqlStr As String
            ' Every text field is trimmed and quote-doubled as in the lookups, so a destAddr of
            ' "O'Hare " is stored as O'Hare.
            With t

                ' The object's createDate and sn are not written. The insert time comes from Now,
                ' concatenated as text by SqlDateText.
                sqlStr = "INSERT INTO transOrders  (vehicleNo, departAddr, destAddr, orderNo, createDate)   VALUES     ('" & Replace(Trim(.vehicleNo), "'", "''") & "','" & Replace(Trim(.departAddr), "'", "''") & "','" & Replace(Trim(.destAddr), "'", "''") & "','" & Replace(Trim(.orderNo), "'", "''") & "','" & SqlDateText(Now) & "')"
            End With
            ' Returns the affected-row count reported by SqlExecuteNonQuery.
            Return SqlExecuteNonQuery(sqlConn, sqlStr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransOrdersManager_ Insert")
            ' Unlike the other methods, the failure is rethrown after logging, so a caller sharing
            ' a connection gets the exception rather than a sentinel value.
            Throw ex
        End Try


    End Function

    Public Function Update(ByVal dbStr As String, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Update

    End Function

    Public Function Update(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTransOrders) As Integer Implements InterfaceSqlCommon(Of ClassTransOrders).Update

    End Function
End Class
