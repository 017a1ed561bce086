''' <summary>
''' Serializable set of routes: longest and shortest by distance and by time, plus a recommended
''' one.
''' </summary>
<Serializable()>
Public Class ClassHistoryRoadinfoQueryAdvise
    Public Property distanceLongest As ClassHistoryRoadInfo
    Public Property distanceLeast As ClassHistoryRoadInfo
    Public Property timeLongest As ClassHistoryRoadInfo
    Public Property timeLeast As ClassHistoryRoadInfo
    Public Property advise As ClassHistoryRoadInfo
End Class
