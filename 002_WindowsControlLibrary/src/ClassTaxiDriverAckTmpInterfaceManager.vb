' Blocks a caller until a driver acknowledgement matching a given call id and phone number arrives
' through a database-change monitor, or until a timeout. GetResult stores the keys in fields,
' resets the wait handle and waits. The monitor's change event runs on another thread, scans the
' delivered list and, on a match, stores the record, raises hasRecAckResult and signals the
' handle. The keys are single fields, so only one pending request per instance is tracked at a
' time.
Imports System.Data.SqlClient
Imports System.Threading
Public Class ClassTaxiDriverAckTmpInterfaceManager
    Private WithEvents taxiDriverAckinfoTmpMonitor As ClassMonitorDriverAckInfoTmpChange
    Private hasRecAckResult As Boolean = False
    ''' <summary>
    ''' sp starts unsignalled, and GetResult resets it before waiting, so a Set left over from an
    ''' earlier match cannot end the next wait at once.
    ''' </summary>
    Dim sp As New Threading.AutoResetEvent(False)
    Dim taxiDriverAckInfo As New ClassTaxiDriverAckInfo
    Dim taxiDriverAckInfoManager As New ClassTaxiDriverAckInfoManager
    Property recStr As String
    Sub New(ByVal sqlConn As SqlConnection, ByVal dbStr As String, ByVal isWriteLog As Boolean)
        taxiDriverAckinfoTmpMonitor = New ClassMonitorDriverAckInfoTmpChange(sqlConn, dbStr, isWriteLog)
        _dbStr = dbStr
        recStr = ""
    End Sub
    Dim _callId As Integer
    Dim _callPhone As String
    Dim _dbStr As String
    ''' <summary>
    ''' 根据呼叫id和呼叫号码，获得对应的司机反馈结果
    ''' </summary>
    Public Function GetResult(ByVal callID As Integer, ByVal callPhone As String) As ClassTaxiDriverAckInfo
        Try
            _callId = callID
            _callPhone = callPhone
            hasRecAckResult = False
            taxiDriverAckInfo = New ClassTaxiDriverAckInfo
            sp.Reset()
            ' Waits up to 56000 ms. The result is judged by hasRecAckResult, not by WaitOne's
            ' return value.
            sp.WaitOne(56000)
            If hasRecAckResult Then
                taxiDriverAckInfo.success = True
                Return taxiDriverAckInfo
            Else
                taxiDriverAckInfo.success = False
                Return taxiDriverAckInfo

            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiDriverAckInfo_ GetResult")
        End Try
        ' This line is reached only after an exception is logged, so callers can get Nothing as
        ' well as a record with success = False.
        Return Nothing
    End Function
    Private Sub taxiDriverAckinfoTmpMonitor_taxiDriverAckinfoChangeEvent(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlNotificationEventArgs, ByVal taxiCallAckSmsList As System.Collections.Generic.List(Of ClassTaxiDriverAckInfo)) Handles taxiDriverAckinfoTmpMonitor.taxiDriverAckinfoChangeEvent
        Try
            ' recStr grows by one entry per event and one per item checked, and is never cleared
            ' after the constructor.
            recStr &= String.Format("执行taxiDriverAckinfoChangeEvent,{0}", Now)
            For Each item In taxiCallAckSmsList
                recStr &= String.Format("判断callid:{0},callPhoneNum:{1},_callPhone:{2}", item.callId, item.callPhoneNum, _callPhone)
                If item.callId = _callId And item.callPhoneNum = _callPhone Then
                    ' The loop keeps going after a match, so if several items match, the last one
                    ' is stored.
                    taxiDriverAckInfo = item
                    hasRecAckResult = True
                    sp.Set()
                End If
            Next

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "taxiDriverAckinfoTmpMonitor_taxiDriverAckinfoChangeEvent")
        End Try
    End Sub


End Class
