''' <summary>
''' Plain settings holder with no behaviour of its own, grouping connection, client, remote and
''' local server, serial-style communication and database values for callers to fill.
''' </summary>
Public Class CommCfgHeNan
    Property ConnCode As Integer
    Property ClientPass As String
    Property ClientID As String
    Property RemoteServerIP As String
    Property localServerPort As Integer
    Property RemoteServerPort As Integer
    Property DBAddr As String
    Property DBUsername As String
    Property DBPort As Integer
    Property CommPort As Integer
    Property CommAddr As String
    Property DBPass As String
End Class
