' Stores and reads transport price records in the transPrice table and computes charges from them,
' and also provides a timer that signals once a trial end date has passed. ClassTransPriceManager
' offers most operations as two overloads. The connection-string overload opens a SqlConnection
' inside Using and passes it to the SqlConnection overload, which builds the SQL text and runs it
' through SqlExecuteNonQuery or SqlGetReader. Rows are mapped into ClassTransPrice objects by
' GetClassFromReader, and failures are logged through My.Application.Log and returned as -1 or
' Nothing. ClassTransPrice turns a weight into a size using its density, then prices that size per
' kilometre and per unit of material.
Imports System.Data.SqlClient
Public Class ClassTransPriceManager
    Implements InterfaceSqlCommon(Of ClassTransPrice)
    ''' <summary>
    ''' A result of -1 means either the connection could not be opened or the delete failed. Using
    ''' closes the connection on every path, including the early Return.
    ''' </summary>
    Public Function Delete(ByVal dbStr As String, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Delete
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Delete(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Delete")
        End Try
        Return -1
    End Function
    Public Function Delete(ByVal sqlConn As SqlConnection, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Delete
        Try
            ' The row is chosen only by t.sn; every other property of t is ignored.
            Dim sqlstr As String = "delete from transPrice where sn=" & t.sn
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Delete")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Deletes by sn, not by any flag column, by calling DeleteBySn on a freshly opened connection.
    ''' </summary>
    Public Function DeleteByFlag(ByVal dbStr As String, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).DeleteByFlag
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return DeleteBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ DeleteBySn")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Runs the same statement as Delete(sqlConn, t) but takes the key directly, so callers need
    ''' not build a ClassTransPrice first.
    ''' </summary>
    Public Function DeleteBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).DeleteByFlag
        Try
            Dim sqlstr As String = "delete from transPrice where sn=" & sn
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ DeleteBySn")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' 根据流水号获取运输价格类
    ''' </summary>
    ''' <param name="sn">流水号</param>
    ''' <returns>运输价格类</returns>

    Public Function GetClassByFlag(ByVal dbStr As String, ByVal sn As Integer) As WindowsControlLibrary.ClassTransPrice Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetClassByFlag
        ' Nothing is returned both when no row has this sn and when the connection fails, so the
        ' result alone cannot tell the two apart.
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassBySn(sqlConn, sn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassBySn")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByMaterialNameNotUse(ByVal dbStr As String, ByVal materialName As String) As WindowsControlLibrary.ClassTransPrice Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetClassByFlag
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByMaterialNameNotUse(sqlConn, materialName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassByMaterialNameNotUse")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 根据流水号获取运输价格类
    ''' </summary>
    ''' <param name="sqlConn">数据库连接对象</param>
    ''' <param name="sn">流水号</param>
    ''' <returns>运输价格类</returns>
    Public Function GetClassBySn(ByVal sqlConn As SqlConnection, ByVal sn As Integer) As WindowsControlLibrary.ClassTransPrice Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetClassByFlag
        Try
            Dim sqlstr As String = "select * from transPrice where sn=" & sn
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "ClassTransPriceManager_ GetClassBySn")
                ' The Return inside the loop hands back only the first row. If the reader yields
                ' no row, control falls through to Return Nothing, and Using disposes the reader
                ' on both paths.
                While r.Read()
                    Return GetClassFromReader(r)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassBySn")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByMaterialNameNotUse(ByVal sqlConn As SqlConnection, ByVal materialName As String) As WindowsControlLibrary.ClassTransPrice Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetClassByFlag
        Try
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassByMaterialNameNotUse")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' 根据SqlDataReader 数据集获取运输价格类
    ''' </summary>
    ''' <param name="r">SqlDataReader 数据集</param>
    ''' <returns>运输价格类</returns>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassTransPrice
        Try
            ' Each column is read by name and converted to the property's type. A missing column
            ' or a DBNull in any of them throws; that is logged here and yields Nothing rather
            ' than a partly filled object.
            Dim t As New ClassTransPrice
            With t
                .centersn = r("centersn")
                .createdate = r("createdate")
                .fstKmPrice = r("fstKmPrice")
                .materialDensity = r("materialDensity")
                .materialName = r("materialName")
                .materialPrice = r("materialPrice")
                .maxKmLimit = r("maxKmLimit")
                .sn = r("sn")
                .stepKmPrice = r("stepKmPrice")
            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function

    Public Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As System.Collections.Generic.List(Of WindowsControlLibrary.ClassTransPrice) Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetListByFlag

        Return Nothing
    End Function

    Public Function GetListByFlagNotUse(ByVal dbStr As String, ByVal flag As String) As System.Collections.Generic.List(Of WindowsControlLibrary.ClassTransPrice) Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetListByFlag

        Return Nothing
    End Function
    Public Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As System.Collections.Generic.List(Of WindowsControlLibrary.ClassTransPrice) Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetListByFlag
        Return Nothing
    End Function
    Public Function GetListByFlagNotUse(ByVal sqlConn As SqlConnection, ByVal flag As String) As System.Collections.Generic.List(Of WindowsControlLibrary.ClassTransPrice) Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).GetListByFlag
        Return Nothing
    End Function

    Public Function Insert(ByVal dbStr As String, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Insert
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Insert")
        End Try
        Return -1
    End Function

    Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Insert
        Try
            With t
                ' createDate is stamped with the current time, not t.createdate, and sn is not
                ' written. materialName is trimmed and each single quote doubled so the name stays
                ' inside its SQL string literal.
                Dim sqlStr As String = "INSERT INTO transPrice " _
                & " (materialName, materialPrice, materialDensity, fstKmPrice, stepKmPrice, maxKmLimit, centersn, createDate)  " _
                & " VALUES     ('" & Trim(t.materialName).Replace("'", "''") & "'," & .materialPrice & "," & .materialDensity & "," & .fstKmPrice _
                & "," & .stepKmPrice & "," & .maxKmLimit & "," & .centersn & ",'" & SqlDateText(Now) & "') "
                Return SqlExecuteNonQuery(sqlConn, sqlStr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Insert")
        End Try
        Return -1
    End Function
    Public Function Update(ByVal dbStr As String, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Update
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Update")
        End Try
        Return -1
    End Function

    Public Function Update(ByVal sqlConn As SqlConnection, ByVal t As WindowsControlLibrary.ClassTransPrice) As Integer Implements InterfaceSqlCommon(Of WindowsControlLibrary.ClassTransPrice).Update
        Try
            ' Overwrites every column except sn with the values on t, including createDate from
            ' t.createdate. A caller that loads a record with GetClassBySn and changes one
            ' property therefore keeps the other stored values.
            Dim sqlstr As String = "UPDATE    transPrice  SET materialName ='" & Trim(t.materialName).Replace("'", "''") & "', materialPrice =" & t.materialPrice & ", materialDensity =" & t.materialDensity & ", fstKmPrice =" & t.fstKmPrice & ", stepKmPrice =" & t.stepKmPrice & ", maxKmLimit =" & t.maxKmLimit & ", centersn =" & t.centersn & ", createDate ='" & SqlDateText(t.createdate) & "' where sn=" & t.sn
            Return SqlExecuteNonQuery(sqlConn, sqlstr)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ Update")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Returns Nothing if the connection cannot be opened, which is distinct from the empty list
    ''' returned when no row matches.
    ''' </summary>
    Public Function GetListByCentersn(ByVal dbStr As String, ByVal centersn As Integer, ByVal materialName As String) As System.Collections.Generic.List(Of ClassTransPrice)
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByCentersn(sqlConn, centersn, materialName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    Public Function GetListByCentersn(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal materialName As String) As System.Collections.Generic.List(Of ClassTransPrice)
        Try
            ' LIKE with % on both sides matches any name containing the trimmed text. An empty
            ' materialName therefore returns every row of that centersn whose name is not null.
            Dim sqlstr As String = " select * from transPrice where centersn=" & centersn & " and materialName like '%" & Trim(materialName).Replace("'", "''") & "%'"
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "ClassTransPriceManager_ GetListByCentersn")
                Dim list As New List(Of ClassTransPrice)()
                While r.Read()
                    Dim t As ClassTransPrice = GetClassFromReader(r)
                    ' Rows that GetClassFromReader could not map come back as Nothing and are
                    ' skipped, so the list can be shorter than the number of rows read.
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByCentersn(ByVal dbStr As String, ByVal centersn As Integer, ByVal materialName As String) As WindowsControlLibrary.ClassTransPrice
        Try
            Using sqlConn As SqlConnection = New SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByCentersn(sqlConn, centersn, materialName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassByCentersn")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByCentersn(ByVal sqlConn As SqlConnection, ByVal centersn As Integer, ByVal materialName As String) As WindowsControlLibrary.ClassTransPrice
        Try
            ' Uses an exact match on the trimmed name, not a substring match. If several rows
            ' share this centersn and name, the first one read is returned.
            Dim sqlstr As String = " select * from transPrice where centersn=" & centersn & " and materialName = '" & Trim(materialName).Replace("'", "''") & "'"
            Using r As SqlDataReader = SqlGetReader(sqlConn, sqlstr, "ClassTransPriceManager_ GetClassByCentersn")
                While r.Read()
                    Dim t As ClassTransPrice = GetClassFromReader(r)
                    Return t
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTransPriceManager_ GetClassByCentersn")
        End Try
        Return Nothing
    End Function

End Class
''' <summary>
''' 运输价格
''' </summary>
Public Class ClassTransPrice
    ''' <summary>
    ''' materialName starts as an empty string so Trim and Replace in Insert and Update have a
    ''' string to work on even if it is never set.
    ''' </summary>
    Sub New()
        materialName = String.Empty
        createdate = Now
    End Sub
    Public Property createdate As Date = Now
    Public Property sn As Integer

    Public Property centersn As Integer
    Public Property maxKmLimit As Integer
    Public Property stepKmPrice As Decimal
    Public Property fstKmPrice As Decimal
    Public Property materialDensity As Decimal
    Public Property materialPrice As Decimal
    Public Property materialName As String
    ''' <summary>
    ''' Divides weight by materialDensity and rounds to two decimals by formatting with f2; the
    ''' string is converted back to Decimal on return. A zero density returns 0 instead of raising a
    ''' division error. For example, weight 10 and density 3 gives 3.33.
    ''' </summary>
    Public Function GetSize(ByVal weight As Decimal) As Decimal
        If Me.materialDensity <> 0 Then
            Return Decimal.Divide(weight, Me.materialDensity).ToString("f2")
        End If
        Return 0
    End Function
    Public Function GetTransPriceTotal(ByVal weight As Decimal, ByVal distance As Decimal) As Decimal
        ' Converts distance to billed kilometres. Anything under 1 counts as 1. Otherwise the
        ' floor is taken and raised by one only if the fraction exceeds 0.5, so 3.6 bills 4 while
        ' 3.5 bills 3.
        Dim sKmPrice As Decimal = System.Math.Floor(distance)
        If distance < 1 Then
            sKmPrice = 1
        Else
            sKmPrice = IIf(distance - sKmPrice > 0.5, sKmPrice + 1, sKmPrice)
        End If
        ' The first kilometre costs fstKmPrice and each further billed kilometre adds stepKmPrice.
        ' Example: fstKmPrice 5, stepKmPrice 2, distance 3.6 (4 km), weight 10, density 2.5 (size
        ' 4) gives perprice 5+3*2=11 and a result of 44.
        Dim perprice As Decimal = fstKmPrice + (sKmPrice - 1) * stepKmPrice
        Dim size As Decimal = GetSize(weight)
        ' A size that is not positive, coming from zero density or a zero or negative weight,
        ' makes the transport charge 0.
        If size > 0 Then
            Return perprice * size
        End If
        Return 0
    End Function
    Public Function GetMaterialPriceTotal(ByVal weight As Decimal) As Decimal
        Dim size As Decimal = GetSize(weight)
        ' Only an exact 0 size short-circuits here; a negative size is still multiplied by
        ' materialPrice.
        If size = 0 Then
            Return 0
        End If
        Return size * materialPrice
    End Function
    Public Function GetTotalPrice(ByVal weight As Decimal, ByVal distance As Decimal) As Decimal
        ' Adds the transport and material charges. With the figures above and materialPrice 3, the
        ' total is 44+4*3=56.
        Return GetTransPriceTotal(weight, distance) + GetMaterialPriceTotal(weight)
    End Function
    Public Overrides Function ToString() As String
        With Me
            ' Writes all nine properties as name:value pairs in a fixed order.
            Return String.Format("centersn:{0},createdate:{1},fstKmPrice:{2},materialDensity:{3},materialName:{4},materialPrice:{5},maxKmLimit:{6},sn:{7},stepKmPrice:{8}", .centersn, .createdate, .fstKmPrice, .materialDensity, .materialName, .materialPrice, .maxKmLimit, .sn, .stepKmPrice)
        End With
    End Function
End Class
Public Class ClassTrial
    ''' <summary>
    ''' Starts a one-minute timer. myEndDate is assigned after Start, which is harmless because the
    ''' first Elapsed arrives a minute later.
    ''' </summary>
    Sub New(endDate As Date)
        Try
            With myTimer
                .Interval = 1000 * 60
                .Start()
            End With
            myEndDate = endDate
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' With no SynchronizingObject set, System.Timers.Timer raises Elapsed on a thread-pool thread,
    ''' so Trial_Arrial handlers run off the UI thread.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    Private myEndDate As Date = Nothing
    Private Sub myTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles myTimer.Elapsed
        Try
            ' DateDiff counts minute boundaries crossed from myEndDate to Now. Once the end date
            ' has passed, the count stays positive and the timer is never stopped, so Trial_Arrial
            ' is raised again on every tick. Any exception is swallowed.
            If DateDiff(DateInterval.Minute, myEndDate, Now) > 0 Then
                RaiseEvent Trial_Arrial(sender, myEndDate)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Passes the end date given to the constructor. The sender is the timer that raised Elapsed,
    ''' not this ClassTrial.
    ''' </summary>
    Public Event Trial_Arrial(sender As Object, endDate As Date)
End Class
