' Keeps the set of connected LED servers, each with its TCP connection, login details and the
' vehicles it handles, and routes outgoing data to them. Lookups find a server by socket handle,
' centre number or credentials and return its position in the shared list; other methods then use
' that index, which stays valid only until the list changes. A one-minute timer closes and drops
' servers idle for more than five minutes, and the timer, Add, Update and the send methods all
' lock on the list object itself. GetSplit cuts incoming byte buffers at separator patterns and
' raises FoundSplit once for each frame.
Imports ClassLibraryGB
Imports System.Timers

Public Class ClassLedServerManager
    ''' <summary>
    ''' This list is shared between callers and the timer thread and is also used as the lock
    ''' object. It is assigned only in the constructor, so every SyncLock uses the same object.
    ''' </summary>
    Private ledServerList As List(Of ClassLedServer)

#Region "BackCall"
    ''' <summary>
    ''' Returns the list itself, not a copy, so a caller that enumerates it should lock on it,
    ''' because the timer can remove entries at any time.
    ''' </summary>
    Public Function GetLEDServerList() As List(Of ClassLedServer)
        Return ledServerList
    End Function
#End Region

#Region "Sendmgr"
    Public Sub New()
        ledServerList = New List(Of ClassLedServer)
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so the sweep runs alongside
        ' the callers. It is started here, so sweeping begins as soon as the manager exists.
        TimerForLedServerLogin = New Timers.Timer()
        With TimerForLedServerLogin
            .Interval = 60000
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Only the first server whose CenterSN matches is affected. The vehicle is matched by TId, not
    ''' by reference, so a different ClassVehicleInfo object with the same TId still removes the
    ''' stored entry.
    ''' </summary>
    Public Sub RemoveVehicleByCentersn(ByVal csn As Integer, ByVal v As ClassVehicleInfo)
        Try
            Dim lsIndex = GetLedServerByCenterSN(csn)

            If lsIndex = -1 Then
                Exit Sub
            End If
            Dim vIndex = IsContainsTerminal(ledServerList(lsIndex).TerminalList, v)
            If vIndex <> -1 Then
                ledServerList(lsIndex).TerminalList.Remove(ledServerList(lsIndex).TerminalList(vIndex))
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "RemoveVehicleByCentersn")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the vehicle or replaces it in place. If an entry with the same TId exists, the new
    ''' object overwrites it at the same position, so the list never holds two entries with one TId
    ''' through this method.
    ''' </summary>
    Public Sub AddVehicleByCentersn(ByVal csn As Integer, ByVal v As ClassVehicleInfo)
        Try
            Dim lsIndex = GetLedServerByCenterSN(csn)

            If lsIndex = -1 Then
                Exit Sub
            End If
            Dim vIndex = IsContainsTerminal(ledServerList(lsIndex).TerminalList, v)
            If vIndex = -1 Then
                ledServerList(lsIndex).TerminalList.Add(v)
            Else
                ledServerList(lsIndex).TerminalList(vIndex) = v
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddVehicleByCentersn")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the position of the first entry with a matching TId, or -1. If an exception occurs
    ''' during the scan (for example a null entry), it is logged and -1 is returned, the same result
    ''' as not found.
    ''' </summary>
    Public Function IsContainsTerminal(ByVal tmList As List(Of ClassVehicleInfo), ByVal v As ClassVehicleInfo) As Integer
        Try
            Dim i As Integer = 0
            For Each t As ClassVehicleInfo In tmList
                If t.TId = v.TId Then
                    Return i
                End If
                i = i + 1
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsContainsTerminal")
        End Try
        Return -1
    End Function

    Private WithEvents TimerForLedServerLogin As Timers.Timer
    ''' <summary>
    ''' Servers are gathered in removeList and removed after the loop, because removing from a List
    ''' inside its For Each would throw. Close comes before removeList.Add, so a server whose Close
    ''' throws stays in the list and is tried again on the next tick.
    ''' </summary>
    Private Sub TimerForLedServerLogin_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerForLedServerLogin.Elapsed
        Try
            SyncLock Me.ledServerList
                Dim removeList As New List(Of ClassLedServer)
                For Each ls As ClassLedServer In Me.ledServerList
                    Try
                        ' A server is dropped once DateDiff counts more than 5 minutes since
                        ' LastEventTime. Nothing in this class refreshes that time except the
                        ' ClassLedServer constructor, so callers must call UpdateLastTime on
                        ' activity.
                        If DateDiff(DateInterval.Minute, ls.LastEventTime, Now) > 5 Then
                            ls.ItcpLed.Close()
                            removeList.Add(ls)
                        End If
                    Catch ex As Exception
                        My.Application.Log.WriteException(ex, TraceEventType.Critical, "TimerForLedServerLogin_Tick")
                    End Try
                Next
                For Each ls As ClassLedServer In removeList
                    Me.ledServerList.Remove(ls)
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TimerForLedServerLogin_Tick")
        End Try
    End Sub

    Public Sub Add(ByVal ls As ClassLedServer)
        SyncLock Me.ledServerList
            Me.ledServerList.Add(ls)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the entry at lsIndex. An index obtained before a timer sweep may now point to a
    ''' different server or be out of range.
    ''' </summary>
    Public Sub Update(ByVal lsIndex As Integer, ByVal ls As ClassLedServer)
        SyncLock Me.ledServerList
            Me.ledServerList(lsIndex) = ls
        End SyncLock
    End Sub

    ''' <summary>
    ''' This setter does not take the list lock, so the index can shift if the timer removes an
    ''' earlier entry in between.
    ''' </summary>
    Public Sub UpdateLastTime(ByVal lsIndex As Integer, ByVal lastTime As DateTime)
        Me.ledServerList(lsIndex).LastEventTime = lastTime
    End Sub

    ''' <summary>
    ''' Matches on the TITCP socketHandle value, not the object. The first server with that handle
    ''' is returned, or Nothing if none matches or the scan throws.
    ''' </summary>
    Public Function GetLedServer(ByVal itcp As TITCP) As ClassLedServer
        Try
            Dim i As Integer = 0
            While i < Me.ledServerList.Count
                If Me.ledServerList.Item(i).ItcpLed.socketHandle = itcp.socketHandle Then
                    Return Me.ledServerList.Item(i)
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLedServer")
        End Try
        Return Nothing
    End Function

    Public Function GetLedServerIndex(ByVal itcp As TITCP) As Integer
        Try
            Dim i As Integer = 0
            While i < Me.ledServerList.Count
                If Me.ledServerList.Item(i).ItcpLed.socketHandle = itcp.socketHandle Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLedServerIndex")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first index whose UserInfo.CenterSN equals csn, or -1. Add and Remove use this,
    ''' so when two servers share a centre number, only the first receives vehicle changes.
    ''' </summary>
    Public Function GetLedServerByCenterSN(ByVal csn As Integer) As Integer
        Try
            Dim i As Integer = 0
            While i < Me.ledServerList.Count
                If Me.ledServerList.Item(i).UserInfo.CenterSN = csn Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLedServerByCenterSN")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Compares both user name and password case-insensitively through ToLower. And evaluates both
    ''' sides, so a null password throws even when the names differ; the catch then turns that into
    ''' -1.
    ''' </summary>
    Public Function GetLedServerIndex(ByVal ls As ClassLedServer) As Integer
        Try
            Dim i As Integer = 0
            While i < Me.ledServerList.Count
                If Me.ledServerList.Item(i).UserInfo.UserName.ToLower = ls.UserInfo.UserName.ToLower And Me.ledServerList.Item(i).UserInfo.UserPwd.ToLower = ls.UserInfo.UserPwd.ToLower Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetLedServerIndex")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Uses the same socket-handle match as GetLedServerIndex(TITCP) and returns the same index or
    ''' -1.
    ''' </summary>
    Public Function IsLedServerLogin(ByVal itcp As TITCP) As Integer
        Try
            Dim i As Integer = 0
            While i < Me.ledServerList.Count
                If Me.ledServerList.Item(i).ItcpLed.socketHandle = itcp.socketHandle Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsLedServerLogin")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Keeps the login entries whose terminalID is in the given server's vehicle list, in input
    ''' order. An invalid lsIndex throws inside the Try, so the result is Nothing rather than an
    ''' empty list.
    ''' </summary>
    Public Function GetOnlineTerminalListByItcp(ByVal lsIndex As Integer, ByVal tList As List(Of ClassTerminalLoginInfo)) As List(Of ClassTerminalLoginInfo)
        Try
            Dim nt As New List(Of ClassTerminalLoginInfo)
            For Each t As ClassTerminalLoginInfo In tList
                Dim vifo = Me.ledServerList(lsIndex).GetTerminalByTid(t.terminalID)
                If Not vifo Is Nothing Then
                    nt.Add(t)
                End If
            Next
            Return nt
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOnlineTerminalListByItcp")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Filters by the same test as GetOnlineTerminalListByItcp. An invalid lsIndex likewise yields
    ''' Nothing.
    ''' </summary>
    Public Function GetAccOnTerminalListByItcp(ByVal lsIndex As Integer, ByVal tList As List(Of ClassTerminalLoginInfo)) As List(Of ClassTerminalLoginInfo)
        Try
            Dim nt As New List(Of ClassTerminalLoginInfo)
            For Each t As ClassTerminalLoginInfo In tList
                Dim vifo = Me.ledServerList(lsIndex).GetTerminalByTid(t.terminalID)
                If Not vifo Is Nothing Then
                    nt.Add(t)
                End If
            Next
            Return nt
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetAccOnTerminalListByItcp")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The message is built from the TId of the vehicle entry held by the first server that handles
    ''' tid, and SendBytesToLedServer sends it once to every server that does.
    ''' </summary>
    Public Sub SendVehicleChangeStateToLedServer(ByVal ledXmlManager As ClassLedXml, ByVal writeFile As Boolean, ByVal tid As String, ByVal isOnLine As Boolean, ByVal trackTid As String)
        Try
            SyncLock Me.ledServerList
                For Each l As ClassLedServer In Me.ledServerList
                    Dim vifo = l.GetTerminalByTid(tid)
                    If Not vifo Is Nothing Then
                        SendBytesToLedServer(Me.ledServerList, ledXmlManager.CreateCHANGEOFSTATE_INFO(vifo.TId, isOnLine), writeFile, tid, trackTid)
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendVehicleChangeStateToLedServer")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the plain variant, the whole vehicle entry is passed to the XML builder, not only its
    ''' TId. Delivery still goes through SendBytesToLedServer, which reaches every server holding
    ''' tid.
    ''' </summary>
    Public Sub SendVehicleChangeStateExToLedServer(ByVal ledXmlManager As ClassLedXml, ByVal writeFile As Boolean, ByVal tid As String, ByVal isOnLine As Boolean, ByVal trackTid As String)
        Try
            SyncLock Me.ledServerList
                For Each l As ClassLedServer In Me.ledServerList
                    Dim vifo = l.GetTerminalByTid(tid)
                    If Not vifo Is Nothing Then
                        SendBytesToLedServer(Me.ledServerList, ledXmlManager.CreateCHANGEOFSTATE_INFOEx(vifo, isOnLine), writeFile, tid, trackTid)
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendVehicleChangeStateExToLedServer")
        End Try
    End Sub
#End Region

#Region "byteSend"

    ''' <summary>
    ''' The payload b is wrapped once, using the first server that holds tid, and then sent to every
    ''' server that holds it. If no server holds tid, nothing is built or sent.
    ''' </summary>
    Public Sub SendDownLoadDataToLedServer(ByVal ledXmlManager As ClassLedXml, ByVal tid As String, ByVal writeFile As Boolean, ByVal b As Byte(), ByVal trackTid As String)
        Try
            SyncLock Me.ledServerList
                For Each l As ClassLedServer In Me.ledServerList
                    Dim vifo = l.GetTerminalByTid(tid)
                    If Not vifo Is Nothing Then
                        SendBytesToLedServer(Me.ledServerList, ledXmlManager.CreateLedDownLoadDataToLedServer(vifo.TId, b), writeFile, tid, trackTid)
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendDownLoadDataToLedServer")
        End Try
    End Sub

    Public Sub SendBytesToLedServer(ByVal lslist As List(Of ClassLedServer), ByVal b As Byte(), ByVal writeLog As Boolean, ByVal tid As String, ByVal trackTid As String)
        Try
            ' Callers here already hold this same lock. Monitor locks are re-entrant on one
            ' thread, so the nested SyncLock does not block.
            SyncLock lslist
                For Each l As ClassLedServer In lslist
                    ' The first log entry is written for every server in the list when tracing
                    ' applies. The second is written only after an actual send, so the two counts
                    ' can differ.
                    If writeLog And tid = trackTid Then
                        My.Application.Log.WriteEntry(String.Format("准备{1}send data to LED发布:{0}", BitConverter.ToString(b), tid))
                    End If
                    Dim vifo = l.GetTerminalByTid(tid)
                    If Not vifo Is Nothing Then
                        l.ItcpLed.Send(b)
                        If writeLog And tid = trackTid Then
                            My.Application.Log.WriteEntry(String.Format("{1}send data to LED发布:{0}", BitConverter.ToString(b), tid))
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendBytesToLedServer4")
        End Try
    End Sub


    Public Event needSendDataToTerminal(ByVal tid As String, ByVal sendInfoByte As Byte(), ByVal ledServer As ClassTcpServer, ByVal writeLog As Boolean, ByVal ti As ClassTerminalLoginInfo)
    ''' <summary>
    ''' Raising the event runs the handlers synchronously on this thread. An exception thrown by a
    ''' handler is caught and logged here instead of reaching the caller.
    ''' </summary>
    Public Sub SendByteToLed(ByVal tid As String, ByVal sendInfoByte As Byte(), ByVal t As ClassTerminalLoginInfo, ByVal ledServer As ClassTcpServer, ByVal writeLog As Boolean)
        Try
            RaiseEvent needSendDataToTerminal(tid, sendInfoByte, ledServer, writeLog, t)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "SendByteToLed")
        End Try
    End Sub
#End Region
#Region "ledMessage"

    ''' <summary>
    ''' Builds a fixed 15-byte sequence each call, so a caller may change the returned array without
    ''' affecting later calls. Assigning to the function name sets the return value.
    ''' </summary>
    Public Function GetSendLedAlertToLed() As Array
        Dim sendInfoByte(14) As Byte
        sendInfoByte(0) = &H7E
        sendInfoByte(1) = &H43
        sendInfoByte(2) = &H0
        sendInfoByte(3) = &HB
        sendInfoByte(4) = &H0
        sendInfoByte(5) = &H0
        sendInfoByte(6) = &H41
        sendInfoByte(7) = &H4C
        sendInfoByte(8) = &H41
        sendInfoByte(9) = &H52
        sendInfoByte(10) = &H0
        sendInfoByte(11) = &H5
        sendInfoByte(12) = &HF5
        sendInfoByte(13) = &H44
        sendInfoByte(14) = &H7E

        GetSendLedAlertToLed = sendInfoByte
    End Function

    ''' <summary>
    ''' Builds a fixed 13-byte sequence each call, in the same way as the alert message.
    ''' </summary>
    Public Function GetSendLedCancelAlertToLed() As Array
        Dim sendInfoByte(12) As Byte
        sendInfoByte(0) = &H7E
        sendInfoByte(1) = &H43
        sendInfoByte(2) = &H0
        sendInfoByte(3) = &H9
        sendInfoByte(4) = &H0
        sendInfoByte(5) = &H0
        sendInfoByte(6) = &H55
        sendInfoByte(7) = &H41
        sendInfoByte(8) = &H4C
        sendInfoByte(9) = &H4D
        sendInfoByte(10) = &H6B
        sendInfoByte(11) = &H7A
        sendInfoByte(12) = &H7E

        GetSendLedCancelAlertToLed = sendInfoByte
    End Function

#End Region

#Region "ledServerReceive"
    Public Event FoundSplit(ByVal o As Object, ByVal b As Byte())

    ''' <summary>
    ''' Splits recursively. For ledSplit24, frame = bytes 0..i+1, ending with the 26 26 pair, and
    ''' the rest begins with 24 24. Example: [A,B,26,26,24,24,C] gives i=2, frame [A,B,26,26], rest
    ''' [24,24,C]. The rest has fewer than four bytes after the separator, so it is raised whole.
    ''' Recursion depth equals the number of separators found.
    ''' </summary>
    Public Sub GetSplit(ByVal b As Byte(), ByVal tid As String, ByVal splitType As EnumLedSplitType)
        Try
            Select Case splitType
                Case EnumLedSplitType.ledSplit24
                    Dim i = FindSplit24(b)
                    If i <> -1 Then
                        ' by(i + 1) declares i+2 elements, so the frame runs through the second
                        ' byte of the separator.
                        Dim by(i + 1) As Byte
                        Array.Copy(b, 0, by, 0, by.Length)
                        RaiseEvent FoundSplit(tid, by)
                        ' A new array, so the frame already passed to handlers is not overwritten
                        ' by the copy below.
                        by = New Byte(b.Length - by.Length - 1) {}
                        Array.Copy(b, i + 2, by, 0, by.Length)
                        GetSplit(by, tid, splitType)
                    Else
                        RaiseEvent FoundSplit(tid, b)
                    End If
                Case EnumLedSplitType.ledSplit7E
                    ' For ledSplit7E, frame = bytes 0..i, and the rest starts at the second 7E.
                    ' Example: [7E,01,7E,7E,02,7E] gives i=2, frame [7E,01,7E], rest [7E,02,7E].
                    ' The rest has no 7E 7E pair, so it is raised as is. An empty input raises
                    ' FoundSplit with an empty array.
                    Dim i = FindSplit7E(b)
                    If i <> -1 Then
                        Dim by(i) As Byte
                        Array.Copy(b, 0, by, 0, by.Length)
                        RaiseEvent FoundSplit(tid, by)
                        ' The remainder length is b.Length minus the frame length. It is at least
                        ' one byte here, because the match needs i+1 to be in range.
                        by = New Byte(b.Length - by.Length - 1) {}
                        Array.Copy(b, i + 1, by, 0, by.Length)
                        GetSplit(by, tid, splitType)
                    Else
                        RaiseEvent FoundSplit(tid, b)
                    End If
            End Select
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetSplit_ledserver" & ex.StackTrace & BitConverter.ToString(b))
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first 26 26 24 24 run. The bound b.Length - 3 keeps b(i + 3) in range, and inputs
    ''' shorter than four bytes return -1 without looping.
    ''' </summary>
    Private Function FindSplit24(b As Byte()) As Integer
        Try
            Dim i As Integer = 0
            While i < b.Length - 3
                If b(i) = &H26 And b(i + 1) = &H26 And b(i + 2) = &H24 And b(i + 3) = &H24 Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSplit")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Finds the first pair of adjacent 7E bytes. The bound keeps b(i + 1) in range, and a
    ''' single-byte or empty input returns -1.
    ''' </summary>
    Private Function FindSplit7E(b As Byte()) As Integer
        Try
            Dim i As Integer = 0
            While i < b.Length - 1
                If b(i) = &H7E And b(i + 1) = &H7E Then
                    Return i
                End If
                i = i + 1
            End While
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "FindSplit")
        End Try
        Return -1
    End Function
#End Region

End Class

''' <summary>
''' Holds one LED server connection: its TCP channel, login details, the vehicles it handles and the
''' time of its last activity, which the manager's timer reads.
''' </summary>
Public Class ClassLedServer
    Private itcpLedValue As TITCP
    Private userInfoValue As New ClassUserInfo
    Private terminalListValue As New List(Of ClassVehicleInfo)
    Private lastEventTimeValue As DateTime
    Public Sub New()
        ' Starts the idle clock at creation, so a new server gets the full five minutes before the
        ' timer can drop it.
        Me.LastEventTime = Now
    End Sub
    Public Property ItcpLed() As TITCP
        Get
            Return itcpLedValue
        End Get
        Set(ByVal value As TITCP)
            itcpLedValue = value
        End Set
    End Property

    Public Property UserInfo() As ClassUserInfo
        Get
            Return userInfoValue
        End Get
        Set(ByVal value As ClassUserInfo)
            userInfoValue = value
        End Set
    End Property

    Public Property TerminalList() As List(Of ClassVehicleInfo)
        Get
            Return terminalListValue
        End Get
        Set(ByVal value As List(Of ClassVehicleInfo))
            terminalListValue = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first vehicle whose TId equals tid, or Nothing. The manager's send methods use a
    ''' non-Nothing result as the test for whether this server handles a terminal.
    ''' </summary>
    Public Function GetTerminalByTid(ByVal tid As String) As ClassVehicleInfo
        Try
            For Each v As ClassVehicleInfo In Me.TerminalList
                If v.TId = tid Then
                    Return v
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalByTid")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches on VehicleNO with exact, case-sensitive string equality and returns the first hit,
    ''' or Nothing.
    ''' </summary>
    Public Function GetTerminalByVno(ByVal vno As String) As ClassVehicleInfo
        Try
            For Each v As ClassVehicleInfo In Me.TerminalList
                If v.VehicleNO = vno Then
                    Return v
                End If
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTerminalByVno")
        End Try
        Return Nothing
    End Function

    Public Property LastEventTime() As DateTime
        Get
            Return lastEventTimeValue
        End Get
        Set(ByVal value As DateTime)
            lastEventTimeValue = value
        End Set
    End Property
End Class
