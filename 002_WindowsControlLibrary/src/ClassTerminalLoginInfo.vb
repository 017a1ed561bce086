''' <summary>
''' Tracks one terminal's login state: its connection, address, GPS validity, login mode, last
''' position, and login and update times.
''' </summary>
Public Class ClassTerminalLoginInfo
    Public Property terminalID As String = ""
    Public Property ITcp As TITCP
    Public Property isOnline As Boolean
    Public Property tIP As String = ""
    Public Property tPort As Integer
    Public Property IsValideGps As EnumIsValideGps = EnumIsValideGps.无效定位
    Public Property LoginMode As EnumTerminalLoginMode = EnumTerminalLoginMode.普通通知
    ''' <summary>
    ''' Coordinates are kept as text and default to "0".
    ''' </summary>
    Public Property Lng As String = "0"
    Public Property Lat As String = "0"
    Public Property LoginTime As Date = Now
    Public Property LastUpdateTime As Date = Now

    Public Overrides Function ToString() As String
        ' Formats every field except ITcp on one line, with times as yyyy-MM-dd HH:mm:ss.
        Return String.Format("terminalID:{0},online:{1},ip:{2},port:{3},gps:{4},mode:{5},lng:{6},lat:{7},login:{8:yyyy-MM-dd HH:mm:ss},update:{9:yyyy-MM-dd HH:mm:ss}", terminalID, isOnline, tIP, tPort, IsValideGps, LoginMode, Lng, Lat, LoginTime, LastUpdateTime)
    End Function
End Class
