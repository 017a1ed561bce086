' Reads and writes TaxiFei rows in SQL Server, and every read joins Vehicle so each row comes back
' with its vehicle number. Most operations come in pairs. The overload taking a connection string
' opens a SqlConnection, hands it to the overload taking an open connection, and disposes it
' afterwards. The connection overloads build SQL text by concatenation and run it through
' ModuleSql.SqlGetReader or ModuleSql.SqlExecuteNonQuery, and read results become ClassTaxiFei
' objects through GetClassFromReader. Methods that do work catch every exception, log it as
' Critical, and return Nothing for reads or -1 for writes.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class ClassTaxiFeiManager
    Implements InterfaceSqlCommon(Of ClassTaxiFei)

    Public Function Delete(ByVal dbStr As String, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Delete
    End Function
    Public Function DeleteNotUse(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Delete
    End Function

    Public Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).DeleteByFlag
    End Function
    Public Function DeleteByFlagNotUse(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As Integer) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).DeleteByFlag
    End Function
    Public Function GetClassByFlag(ByVal dbStr As String, ByVal flag As Integer) As ClassTaxiFei Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetClassByFlag
        Return Nothing
    End Function

    Public Function GetClassByTid(ByVal dbStr As String, ByVal tid As String) As ClassTaxiFei Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetClassByFlag
        ' The connection is opened here before delegating, because the connection overload expects
        ' an open connection. The Using block still closes it even though the Return leaves from
        ' inside it.
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetClassByTid(sqlConn, tid)
            End Using
        Catch ex As Exception
            ' Any failure, including a failed Open, reaches the caller only as a Nothing result,
            ' with the details in the application log.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetClassByTid")
        End Try
        Return Nothing
    End Function
    Public Function GetClassByFlagNotUse(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal flag As Integer) As ClassTaxiFei Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetClassByFlag
        Return Nothing
    End Function

    Public Function GetClassByTid(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal tid As String) As ClassTaxiFei Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetClassByFlag
        Dim sqlstr As String
        Try

            ' The tid is trimmed and each single quote is doubled so the value stays inside its
            ' string literal. Because of the INNER JOIN, a TaxiFei row whose TID has no matching
            ' Vehicle.TerminalID is not found.
            sqlstr = "SELECT     TaxiFei.*, Vehicle.VehicleNO " & _
                    " FROM         TaxiFei INNER JOIN  Vehicle ON TaxiFei.TID = Vehicle.TerminalID where TaxiFei.TID='" & Replace(Trim(tid), "'", "''") & "'"

            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlstr, "GetClassByTid")
                ' The Return inside the loop hands back the first row only. When the query yields
                ' no rows, the loop never runs and Nothing is returned at the end.
                While reader.Read()
                    Return GetClassFromReader(reader)
                End While
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetClassByTid")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps the row the reader is currently on, so Read must already have returned True. companyId,
    ''' operateUser, tid and the vehicle number are trimmed, while oprIp is copied as is. A missing
    ''' or unconvertible column throws inside the Try, so that row comes back as Nothing. The list
    ''' readers skip Nothing rows, so a bad row does not fail the whole list.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As System.Data.SqlClient.SqlDataReader) As ClassTaxiFei
        Try

            Dim t As New ClassTaxiFei
            With t
                .companyId = Trim(r("companyId"))
                .yuE = r("yuE")
                .operateUser = Trim(r("operateUser"))
                .oprDate = r("oprDate")
                .oprIp = r("oprIp")
                .tid = Trim(r("tid"))
                ' VehicleNO is not a TaxiFei column; every query that feeds this method adds it
                ' through the join with Vehicle.
                .vno = Trim(r("VehicleNO"))
                .ackCount = r("ackCount")
            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
    Public Function GetListByCentersnTid(ByVal dbStr As String, ByVal centersn As Integer, ByVal tidList As String) As Generic.List(Of ClassTaxiFei)
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByCentersnTid(sqlConn, centersn, tidList)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCentersnTid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the TaxiFei rows for vehicles grouped under one center. tidList is an optional
    ''' comma-separated string of terminal IDs that narrows the result.
    ''' </summary>
    Public Function GetListByCentersnTid(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal centersn As Integer, ByVal tidList As String) As Generic.List(Of ClassTaxiFei)
        Dim sqlstr As String
        Try

            ' centersn is an Integer, so it is concatenated as a bare number without quotes.
            sqlstr = "SELECT     TaxiFei.*,vehicle.vehicleno " & _
                    " FROM   _Grouping INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
                    " INNER JOIN  TaxiFei ON Vehicle.TerminalID = TaxiFei.TID " & _
                    " WHERE     (_Grouping.CenterSN = " & centersn & ")"

            ' An empty tidList adds no terminal filter, so every vehicle of the center is
            ' returned. A Nothing tidList throws here, and the method then returns Nothing.
            If tidList.Length > 0 Then
                Dim ss() As String = tidList.Split(",")
                Dim s1 As String
                s1 = ""
                For Each s As String In ss
                    ' Each piece is trimmed, quote-doubled and prefixed with " or ". A blank
                    ' piece, such as the one after a trailing comma, still adds a TerminalID=''
                    ' test.
                    s1 = s1 & " or Vehicle.TerminalID='" & Replace(Trim(s), "'", "''") & "'"
                Next

                If s1.Length > 0 Then
                    ' Mid from position 4 drops the leading " or" left by the first piece.
                    ' Example: "A1, B2" builds " or Vehicle.TerminalID='A1' or
                    ' Vehicle.TerminalID='B2'", which becomes " Vehicle.TerminalID='A1' or …" and
                    ' is appended as " and ( … )". The parentheses keep the ORs from escaping the
                    ' center condition.
                    s1 = Mid(s1, 4)
                    sqlstr = sqlstr & " and (" & s1 & ")"
                End If

            End If
            ' An empty list means the query matched nothing, while Nothing means an exception was
            ' logged.
            Dim list As Generic.List(Of ClassTaxiFei) = New Generic.List(Of ClassTaxiFei)
            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlstr, "GetListByCentersnTid")
                While reader.Read()
                    Dim t As ClassTaxiFei = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCentersnTid")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The interface's flag is treated as a center number here. The method opens a connection and
    ''' runs GetListByCentersn, which applies no terminal filter. Its log entry carries the
    ''' GetListByCentersn tag.
    ''' </summary>
    Public Function GetListByFlag(ByVal dbStr As String, ByVal centersn As Integer) As Generic.List(Of ClassTaxiFei) Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetListByFlag

        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByCentersn(sqlConn, centersn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    Public Function GetListByCentersn(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal centersn As Integer) As Generic.List(Of ClassTaxiFei) Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetListByFlag
        Dim sqlstr As String
        Try

            ' Same center query as GetListByCentersnTid called with an empty tidList.
            sqlstr = "SELECT     TaxiFei.*,vehicle.vehicleno " & _
                    " FROM         _Grouping INNER JOIN  Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
                    " INNER JOIN  TaxiFei ON Vehicle.TerminalID = TaxiFei.TID " & _
                    " WHERE     (_Grouping.CenterSN = " & centersn & ")"

            Dim list As Generic.List(Of ClassTaxiFei) = New Generic.List(Of ClassTaxiFei)
            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlstr, "GetListByCentersn")
                While reader.Read()
                    Dim t As ClassTaxiFei = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCentersn")
        End Try
        Return Nothing
    End Function
    Public Function GetListByCompanyId(ByVal dbStr As String, ByVal companyId As String) As List(Of ClassTaxiFei) Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetListByFlag
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByCompanyId(sqlConn, companyId)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCompanyId")
        End Try
        Return Nothing
    End Function
    Public Function GetListByUserName(ByVal dbStr As String, ByVal userName As String) As Generic.List(Of ClassTaxiFei)

        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetListByUserName(sqlConn, userName)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByUserName")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the user's center through UserInfo.Centersn, then returns the TaxiFei rows for every
    ''' vehicle grouped under that center. An unknown user name yields an empty list, not Nothing.
    ''' </summary>
    Public Function GetListByUserName(ByVal sqlconn As System.Data.SqlClient.SqlConnection, ByVal userName As String) As Generic.List(Of ClassTaxiFei)
        Dim sqlstr As String
        Try

            sqlstr = "SELECT     TaxiFei.*,vehicle.vehicleno " & _
                    " FROM         UserInfo INNER JOIN _Grouping ON UserInfo.Centersn = _Grouping.CenterSN" & _
                    " INNER JOIN Vehicle ON _Grouping.VehicleSN = Vehicle.VehicleSN" & _
                    " INNER JOIN TaxiFei ON Vehicle.TerminalID = TaxiFei.TID" & _
                    " WHERE     (UserInfo.UserName = '" & Replace(Trim(userName), "'", "''") & "')"

            Dim list As Generic.List(Of ClassTaxiFei) = New Generic.List(Of ClassTaxiFei)
            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlconn, sqlstr, "GetListByUserName")
                While reader.Read()
                    Dim t As ClassTaxiFei = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByUserName")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Filters on TaxiFei.companyid alone, with no _Grouping join, so a company's terminals are
    ''' returned whatever center they belong to, as long as each TID has a Vehicle row.
    ''' </summary>
    Public Function GetListByCompanyId(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal companyId As String) As List(Of ClassTaxiFei) Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).GetListByFlag
        Dim sqlstr As String
        Try
            sqlstr = "SELECT     TaxiFei.*, Vehicle.VehicleNO " & _
                    " FROM         TaxiFei INNER JOIN  Vehicle ON TaxiFei.TID = Vehicle.TerminalID" & _
                    " where TaxiFei.companyid='" & Replace(Trim(companyId), "'", "''") & "'"

            Dim list As Generic.List(Of ClassTaxiFei) = New Generic.List(Of ClassTaxiFei)
            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlstr, "GetListByCompanyId")
                While reader.Read()
                    Dim t As ClassTaxiFei = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ GetListByCompanyId")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1 when the open or the insert fails, the same value the connection overload returns
    ''' on a caught exception.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Insert
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ Insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' oprDate is always set to the local Now(). The oprDate on t is ignored. yuE is turned into
    ''' text with the current culture, so SQL Server must read its decimal separator, which must
    ''' be '.'. ackCount is not listed, so it takes whatever the column gives a new
    ''' row.
    ''' </summary>
    Public Function Insert(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Insert
        Dim sqlstr As String
        Try
            With t
                ' tid is trimmed before it is stored, and every lookup here compares against a
                ' trimmed tid, so a padded tid from the caller still matches later. The return
                ' value is whatever ModuleSql.SqlExecuteNonQuery reports.
                sqlstr = "INSERT INTO TaxiFei " & _
                                  " (TID, companyId, yuE, operateUser, oprDate, oprIp)   VALUES  ('" & _
                    Replace(Trim(.tid), "'", "''") & "','" & _
                    Replace(Trim(.companyId), "'", "''") & "'," & _
                                      .yuE & ",'" & _
                    Replace(Trim(.operateUser), "'", "''") & "','" & _
                                 SqlDateText(Now) & "','" & _
                    Replace(Trim(.oprIp), "'", "''") & "')"
                Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ Insert")
        End Try

        Return -1
    End Function

    Public Function UpdateAckCount(ByVal dbStr As String, ByVal ackCount As Integer, ByVal tid As String) As Integer
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return UpdateAckCount(sqlConn, ackCount, tid)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateAckCount")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Overwrites ackCount with the given value rather than adding to it, for every TaxiFei row
    ''' whose tid equals the trimmed tid. A tid with no row changes nothing. In this class, Update
    ''' and Insert never write ackCount, so this method is its only writer.
    ''' </summary>
    Public Function UpdateAckCount(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal ackCount As Integer, ByVal tid As String) As Integer
        Dim sqlstr As String
        Try
            sqlstr = "UPDATE    TaxiFei " & _
                           " SET  ackCount =" & ackCount & " where tid='" & Replace(Trim(tid), "'", "''") & "'"
            Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UpdateAckCount")
        End Try

        Return -1
    End Function
    Public Function Update(ByVal dbStr As String, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Update
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Update(sqlConn, t)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ Update")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Rewrites yuE, operateUser, oprIp and companyid from t and stamps oprDate with the local Now,
    ''' matching rows by trimmed tid. ackCount and tid itself are left unchanged.
    ''' </summary>
    Public Function Update(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal t As ClassTaxiFei) As Integer Implements WindowsControlLibrary.InterfaceSqlCommon(Of ClassTaxiFei).Update
        Dim sqlstr As String
        Try
            With t
                sqlstr = "UPDATE    TaxiFei " & _
                               " SET  yuE =" & .yuE & ", operateUser ='" & Replace(Trim(t.operateUser), "'", "''") & "', oprDate ='" & SqlDateText(Now) & "', oprIp ='" & Replace(Trim(.oprIp), "'", "''") & "' ,companyid='" & Replace(t.companyId, "'", "''") & "' where tid='" & Replace(Trim(.tid), "'", "''") & "'"
                Return ModuleSql.SqlExecuteNonQuery(sqlConn, sqlstr)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiManager_ Update")
        End Try
        Return -1
    End Function
   
End Class
