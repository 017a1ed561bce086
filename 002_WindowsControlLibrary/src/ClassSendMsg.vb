''' <summary>
''' Carries one decoded terminal message: position, speed and heading, device states, sensor
''' readings and receive metadata. Text fields default to empty and dates to the construction time.
''' The class is serializable, and ToString gives a comma-separated summary of the core position
''' fields.
''' </summary>
<Serializable()>
Public Class ClassSendMsg
    Implements IDisposable
    Public Property MyTerminalID As String = ""
    Public Property MyProtocolNo As AckInfo = AckInfo.None
    Public Property MyRemoteHostIP As String = ""
    Public Property MyRemotePort As Long
    Public Property MyRecDate As Date = Now
    Public Property MyRecLongtitude As Double
    Public Property MyRecLatitude As Double
    Public Property MyRecSpeed As Single
    Public Property MyRecAngel As Short
    Public Property MyRecBytesTotal As Integer
    Public Property MyRecInterval As Integer
    Public Property MySendInfoSeq As String = ""
    Public Property SystemTime As Date = Now
    Public Property VehicleSN As Integer
    Public Property Vno As String = ""
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing, so callers casting it should check its
    ''' type.
    ''' </summary>
    Public Property Tag As Object = ""
    Public Property srcHexData As String = ""
    Public Property IsValideGpsInfo As EnumIsValideGps = EnumIsValideGps.无效定位
    Public Property IsPowerOn As EnumIsPowerOn = EnumIsPowerOn.熄火
    Public Property IsLoadOn As EnumLoadOnState = EnumLoadOnState.反转
    Public Property Oil As Single
    Public Property Distance As Single
    Public Property temp As Single
    Public Property altitude As Integer
    Public Property voltage As Single
    ''' <summary>
    ''' ClassOilReport.GetKFilterWeight overwrites this with the smoothed value.
    ''' </summary>
    Public Property weight As Double
    Public Property presure As Double
    Public Property LastAccStateTime As ULong
    Public Property CurAccStateTime As ULong
    Public Property LastLoadOnState As EnumLoadOnState = EnumLoadOnState.反转
    Public Property LastLoadOnTime As ULong
    Public Property CurLoadOnTime As ULong
    Public Property DataUsage As ULong
    Public Property AccX As Double
    Public Property AccY As Double
    Public Property AccZ As Double
    Public Property ps1 As Double
    Public Property ps2 As Double
    Public Property ps3 As Double
    Public Property ps4 As Double
    Public Property pd1 As Double
    Public Property pd2 As Double
    Public Property pd3 As Double
    Public Property pd4 As Double
    Public Property humidity As Double
    Public Property ocSensor As Double

    Public Overrides Function ToString() As String
        ' Writes ten fields in fixed order, with the receive date as yyyy-MM-dd HH:mm:ss. Numbers
        ' use the current culture, so a comma decimal separator would add extra fields.
        Return String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", MyTerminalID, MyProtocolNo, MyRecDate.ToString("yyyy-MM-dd HH:mm:ss"), MyRecLongtitude, MyRecLatitude, MyRecSpeed, MyRecAngel, IsValideGpsInfo, IsPowerOn, IsLoadOn)
    End Function

    ''' <summary>
    ''' The type holds no resources and Dispose does nothing, so a Using block around it releases
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
