''' <summary>
''' Holds one sensor configuration row, with string fields starting empty rather than Nothing and
''' createDate taking the construction time.
''' </summary>
Public Class ClassOCSensorConfig
    Public Property sn As Integer
    Public Property createDate As Date = Now
    Public Property displayName As String = ""
    Public Property installPos As String = ""
    Public Property terminalid As String = ""
    Public Property sensorID As Integer
    Public Property sensorType As EnumExternalDeviceIDF3
    Public Property oprState As EnumDatabaseOprState
End Class
