''' <summary>
''' Builds the charge report for one company. It counts TaxiFeiRecord rows per terminal within a
''' time range and turns each grouped row into a ClassTaxiFeiRecordReport. The connection-string
''' overload opens a connection and passes it to the overload that runs the query, disposing it
''' afterwards. Each caught exception is logged as Critical and the caller gets Nothing.
''' </summary>
Public Class ClassTaxiFeiRecordReportManager
    Public Function GetList(ByVal dbStr As String, ByVal tidList As String, ByVal companyId As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiFeiRecordReport)
        Try
            Using sqlConn As New System.Data.SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return GetList(sqlConn, tidList, companyId, startTime, endTime)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordReportManager_ GetList")
        End Try
        Return Nothing
    End Function
    Public Function GetList(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal tidList As String, ByVal companyId As String, ByVal startTime As Date, ByVal endTime As Date) As List(Of ClassTaxiFeiRecordReport)
        Dim sqlstr As String
        Try
            Dim s1 As String
            ' The result of ModulePublicFunction.GetSQLStatementsSplitWithComma is placed
            ' unchanged inside IN ( … ), so it must already be a valid SQL value list.
            s1 = ModulePublicFunction.GetSQLStatementsSplitWithComma(tidList)
            ' Both time bounds are inclusive, through >= and <=. COUNT(*) per group becomes
            ' ackCount. Grouping by TID together with yuE, fei and VehicleNO gives one row per
            ' terminal when each TID joins to a single TaxiFei, company and Vehicle row. companyId
            ' is quote-doubled but not trimmed. Results are sorted by vehicle number.
            sqlstr = "SELECT  TaxiFeiRecord.TID, COUNT(*) AS ackCount, TaxiFei.yuE, taxiCompanyInfo.fei, Vehicle.VehicleNO " & _
                    "  FROM         TaxiFeiRecord INNER JOIN  TaxiFei ON TaxiFeiRecord.TID = TaxiFei.TID INNER JOIN " & _
                    " taxiCompanyInfo ON TaxiFeiRecord.companyId = taxiCompanyInfo.companyID  INNER JOIN " & _
                    " Vehicle ON TaxiFei.TID = Vehicle.TerminalID  WHERE     (TaxiFeiRecord.companyId = '" & Replace(companyId, "'", "''") & "') AND (TaxiFeiRecord.TID IN (" & s1 & ")) " & _
                    " and TaxiFeiRecord.oprDate>='" & SqlDateText(startTime) & "' and  TaxiFeiRecord.oprDate<='" & SqlDateText(endTime) & "'" & _
                    " GROUP BY TaxiFeiRecord.TID, TaxiFei.yuE, taxiCompanyInfo.fei , Vehicle.VehicleNO order by  Vehicle.VehicleNO  "

            Dim list As Generic.List(Of ClassTaxiFeiRecordReport) = New Generic.List(Of ClassTaxiFeiRecordReport)

            Using reader As System.Data.SqlClient.SqlDataReader = ModuleSql.SqlGetReader(sqlConn, sqlstr, "ClassTaxiFeiRecordReportManager_ GetList")
                While reader.Read()
                    Dim t As ClassTaxiFeiRecordReport = GetClassFromReader(reader)
                    If t IsNot Nothing Then
                        list.Add(t)
                    End If
                End While
                Return list
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordReportManager_ GetList")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' totalFei is not read from the query; it is computed later from fei and ackCount, so 3
    ''' records at fee 1.5 give 4.5. The "vehicleNo" lookup still finds the VehicleNO column because
    ''' the reader falls back to a case-insensitive name match.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As System.Data.SqlClient.SqlDataReader) As ClassTaxiFeiRecordReport
        Try

            Dim t As New ClassTaxiFeiRecordReport
            With t
                .ackCount = r("ackCount")
                .terminalID = r("tid")
                .fei = r("fei")
                .vehicleNo = r("vehicleNo")
                .yuE = r("yuE")

            End With
            Return t
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiFeiRecordReportManager_ GetClassFromReader")
        End Try
        Return Nothing
    End Function
End Class
