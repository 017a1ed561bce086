Imports System.Data.SqlClient

''' <summary>
''' Polls a temporary driver-acknowledgement table over a fresh connection and raises
''' taxiDriverAckinfoChangeEvent whenever rows come back, wrapping them in a synthetic
''' SqlNotificationEventArgs so handlers can treat it like a query notification. The timer fires
''' once per start and is restarted after each poll, so polls never overlap. Polling begins in the
''' constructor, so handlers should be attached right away.
''' </summary>
Public Class ClassMonitorDriverAckInfoTmpChange
    Public Event taxiDriverAckinfoChangeEvent(ByVal sender As Object, ByVal e As SqlNotificationEventArgs, ByVal taxiCallAckSmsList As List(Of ClassTaxiDriverAckInfo))

    Private WithEvents monitorTimer As New Timers.Timer(1000)
    Private ReadOnly taxiDriverAckInfoManager As New ClassTaxiDriverAckInfoManager
    Private ReadOnly dbStr As String
    Private ReadOnly writeLog As Boolean

    Public Sub New(ByVal sqlConn As SqlConnection, ByVal dbStr As String, ByVal writeLog As Boolean)
        Me.dbStr = dbStr
        Me.writeLog = writeLog
        monitorTimer.AutoReset = False
        monitorTimer.Start()
    End Sub

    Private Sub monitorTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles monitorTimer.Elapsed
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Dim changes As List(Of ClassTaxiDriverAckInfo) = taxiDriverAckInfoManager.GetListFromTmp(sqlConn)
                If changes IsNot Nothing AndAlso changes.Count > 0 Then
                    If writeLog Then My.Application.Log.WriteEntry(String.Format("TaxiDriverAckInfoTmp:{0}", changes.Count))
                    ' Handlers run on the timer's thread-pool thread before the next poll is
                    ' scheduled, and any exception they throw is logged below.
                    RaiseEvent taxiDriverAckinfoChangeEvent(Me, New SqlNotificationEventArgs(SqlNotificationType.Change, SqlNotificationInfo.Insert, SqlNotificationSource.Data), changes)
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassMonitorDriverAckInfoTmpChange_monitorTimer_Elapsed")
        Finally
            monitorTimer.Start()
        End Try
    End Sub
End Class
