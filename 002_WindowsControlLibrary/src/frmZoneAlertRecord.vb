''' <summary>
''' Keeps the latest zone state for each terminal id and zone name in memory.
''' ClassZoneAlertStateManager maps each tid to a ClassZoneAlertZoneStateName, which maps each zone
''' name to one ClassZoneAlertState. Add creates that state or overwrites it in place with the new
''' state and the current time. Lookups go through GetZoneAlertState at both levels and return
''' Nothing when either the tid or the zone is unknown. Nothing here ever removes an entry, so both
''' tables grow with each new tid and zone name.
''' </summary>
Public Class ClassZoneAlertStateManager

    Private lastZoneStateHash As Hashtable =
            System.Collections.Hashtable.Synchronized(New System.Collections.Hashtable())


    Public Sub Add(ByVal tid As String, ByVal zoneName As String, ByVal zoneState As EnumZoneState)
        Try
            Dim i As ClassZoneAlertZoneStateName
            ' Reading and adding under one lock stops two threads from both finding no entry for a
            ' tid and both calling Hashtable.Add. If both did, the second Add would throw on the
            ' duplicate key.
            SyncLock lastZoneStateHash
                i = lastZoneStateHash(tid)
                If i Is Nothing Then
                    i = New ClassZoneAlertZoneStateName
                    i.Add(tid, zoneName, zoneState)
                    lastZoneStateHash.Add(tid, i)
                Else
                    With i
                        .Add(tid, zoneName, zoneState)
                    End With
                End If
            End SyncLock

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZoneAlertStateManager_ Add")
        End Try
    End Sub

    Public Function GetZoneAlertState(ByVal tid As String, ByVal zoneName As String, ByVal src As String) As ClassZoneAlertState
        Try
            ' This read takes no SyncLock. The Hashtable indexer returns Nothing for a missing key
            ' instead of throwing. src is used only in the log message.
            Dim i As ClassZoneAlertZoneStateName = lastZoneStateHash(tid)
            If i Is Nothing Then
                Return Nothing
            Else
                Return i.GetZoneAlertState(zoneName)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZoneAlertStateManager_ GetZoneAlertState" & ex.StackTrace & " src:" & src)
        End Try
        Return Nothing
    End Function

End Class
<Serializable()> _
Public Class ClassZoneAlertZoneStateName
    Dim lastZoneStateHash As Hashtable =
            System.Collections.Hashtable.Synchronized(New System.Collections.Hashtable())

    Public Sub Add(ByVal tid As String, ByVal zoneName As String, ByVal zoneState As EnumZoneState)
        Try
            ' A missing zone gets a new state object, while an existing one is updated in place. A
            ' reference returned earlier by GetZoneAlertState therefore sees the new values.
            Dim i As ClassZoneAlertState = lastZoneStateHash(zoneName)
            If i Is Nothing Then
                i = New ClassZoneAlertState
                With i
                    .Tid = tid
                    .ZoneName = zoneName
                    .ZoneState = zoneState
                    .lastTime = Now
                End With
                lastZoneStateHash.Add(zoneName, i)
            Else
                With i
                    .lastTime = Now
                    .Tid = tid
                    .ZoneName = zoneName
                    .ZoneState = zoneState
                End With
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZoneAlertZoneName_ Add")
        End Try
    End Sub

    Public Function GetZoneAlertState(ByVal zoneName As String) As ClassZoneAlertState
        Return lastZoneStateHash(zoneName)

    End Function


End Class

<Serializable()> _
Public Class ClassZoneAlertState

    ''' <summary>
    ''' Property initializers run before this body, so lastTime ends up as Now rather than the
    ''' Nothing default on its declaration.
    ''' </summary>
    Public Sub New()
        With Me
            .lastTime = Now
            .Tid = ""
            .ZoneName = ""
            .ZoneState = EnumZoneState.未知
        End With
    End Sub

    ''' <summary>
    ''' Enum formatting prints ZoneState by name, so a fresh object gives ",,未知," followed by its
    ''' creation time.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return String.Format("{0},{1},{2},{3}", .Tid, .ZoneName, .ZoneState, .lastTime)
        End With

    End Function


    Public Property Tid As String
    Public Property ZoneName As String
    Public Property ZoneState As EnumZoneState
    Public Property lastTime As Date = Nothing
End Class
