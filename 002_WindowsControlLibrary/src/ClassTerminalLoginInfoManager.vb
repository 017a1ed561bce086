Imports System.Collections.Concurrent

''' <summary>
''' Keeps a thread-safe registry of logged-in terminals keyed by terminal ID. An update creates an
''' entry the first time a terminal is seen and refreshes it under a lock on that entry. Removal
''' takes the entry out, marks it offline and can close its connection. Returned lists are
''' snapshots.
''' </summary>
Public Class ClassTerminalLoginInfoManager
    Private ReadOnly terminals As ConcurrentDictionary(Of String, ClassTerminalLoginInfo)

    Public Sub New()
        terminals = New ConcurrentDictionary(Of String, ClassTerminalLoginInfo)
    End Sub

    Public Sub New(ByVal capacity As Integer, ByVal concurrencyLevel As Integer)
        ' ConcurrentDictionary takes the concurrency level first, so the two arguments are passed
        ' in swapped order.
        terminals = New ConcurrentDictionary(Of String, ClassTerminalLoginInfo)(concurrencyLevel, capacity)
    End Sub

    Public Function GetTerminalCount() As Integer
        Return terminals.Count
    End Function

    Public Function GetTerminalList() As List(Of ClassTerminalLoginInfo)
        Return terminals.Values.ToList
    End Function

    ''' <summary>
    ''' Returns the matching entry, or Nothing for an unknown ID or a Nothing ID.
    ''' </summary>
    Public Function IsContainsTerminal(ByVal tid As String) As ClassTerminalLoginInfo
        Dim ti As ClassTerminalLoginInfo = Nothing
        If tid IsNot Nothing AndAlso terminals.TryGetValue(tid, ti) Then Return ti
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the IP and port from itcp, or an empty IP and port 0 when itcp is Nothing, and then
    ''' delegates.
    ''' </summary>
    Public Sub UpDateVehicle(ByVal tid As String, ByVal itcp As TITCP, ByVal isValide As EnumIsValideGps, ByVal loginMode As EnumTerminalLoginMode, ByVal lng As String, Optional ByVal lat As String = "0")
        Dim ip As String = ""
        Dim port As Integer = 0
        If itcp IsNot Nothing Then
            ip = itcp.RemoteIP
            port = itcp.RemotePort
        End If
        UpDateVehicle(tid, ip, port, itcp, isValide, loginMode, lng, lat)
    End Sub

    Public Sub UpDateVehicle(ByVal tid As String, ByVal ip As String, ByVal port As Integer, ByVal itcp As TITCP, ByVal isValide As EnumIsValideGps, ByVal loginMode As EnumTerminalLoginMode, ByVal lng As String, ByVal lat As String, Optional ByVal tag As Object = Nothing)
        Try
            If tid Is Nothing OrElse tid.Length = 0 Then Exit Sub
            ' Under contention GetOrAdd may run the factory more than once, but only one entry is
            ' stored, and LoginTime is set only when the entry is created.
            Dim ti As ClassTerminalLoginInfo = terminals.GetOrAdd(tid, Function(k) New ClassTerminalLoginInfo With {.terminalID = k, .LoginTime = Now})
            ' Locking the entry keeps concurrent updates for the same terminal from interleaving
            ' their field writes.
            SyncLock ti
                With ti
                    .tIP = ip
                    .tPort = port
                    ' A Nothing itcp keeps the previous connection, while the IP and port are
                    ' still overwritten.
                    If itcp IsNot Nothing Then .ITcp = itcp
                    .IsValideGps = isValide
                    .LoginMode = loginMode
                    .Lng = lng
                    .Lat = lat
                    .isOnline = True
                    .LastUpdateTime = Now
                End With
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTerminalLoginInfoManager_UpDateVehicle")
        End Try
    End Sub

    Public Function RemoveTerminal(ByVal tid As String) As ClassTerminalLoginInfo
        Dim ti As ClassTerminalLoginInfo = Nothing
        If tid IsNot Nothing AndAlso terminals.TryRemove(tid, ti) Then
            ' Callers still holding this entry, such as lists from GetTerminalList, now see it as
            ' offline.
            ti.isOnline = False
            Return ti
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the entry first and closes its connection afterward, so an unknown ID does nothing.
    ''' </summary>
    Public Sub RemoveAndDisconnectTerminal(ByVal tid As String)
        Dim ti As ClassTerminalLoginInfo = RemoveTerminal(tid)
        If ti IsNot Nothing AndAlso ti.ITcp IsNot Nothing Then
            ti.ITcp.Close()
        End If
    End Sub
End Class
