''' <summary>
''' Describes a vehicle work segment through its begin and end oil, distance, position and time,
''' with WorkTime derived in minutes. ClassWorkStateReport pairs a state and engine status with
''' totals and the list of segments, and ClassWorkStateReportTotal groups one report each for low,
''' stop and run.
''' </summary>
Public Class ClassWorkState
    Public Property sn As Integer
    Public Property createDate As Date
    Public Property EndOil As Double '当前油量,升
    Public Property BeginOil As Double '当前油量,升
    Public Property EndDistance As Double '当前总里程,公里
    Public Property BeginDistance As Double '当前总里程,公里
    Public Property EndLat As Double
    Public Property EndLng As Double
    Public Property BeginLat As Double
    Public Property BeginLng As Double
    Public Property IsPowerOn As EnumIsPowerOn '是否启动
    Public Property speed As Integer '速度
    ReadOnly Property WorkTime As Long '工作时间
        Get
            ' DateDiff counts minute boundaries crossed, so 10:59:50 to 11:00:10 yields 1. The
            ' result is negative when EndDate precedes BeginDate.
            Return DateDiff(DateInterval.Minute, BeginDate, EndDate)
        End Get
    End Property
    Public Property CurrentWorkState As EnumCarRunState '当前工作状态 Workstate
    Public Property EndDate As Date = Now
    Public Property BeginDate As Date = Now
    Public Property Tid As String
    Public Property VehicleNO As String
    ''' <summary>
    ''' Both dates are reassigned from Now, so a new instance reports a WorkTime of 0.
    ''' </summary>
    Public Sub New()
        BeginDate = Now
        EndDate = Now
        createDate = Now
        With Me
            .Tid = ""
            .VehicleNO = ""
        End With
    End Sub
End Class
Public Class ClassWorkStateReportTotal
    Public Property lowStateReport As New ClassWorkStateReport
    Public Property stopStateReport As New ClassWorkStateReport
    Public Property runStateReport As New ClassWorkStateReport
    Public Property vehicleNo As String
End Class
Public Class ClassWorkStateReport
    Public Property IsPowerOn As EnumIsPowerOn '是否熄火
    Public Property totalOil As Decimal '油量
    Public Property totalDistance As Decimal '里程量
    Public Property CurrentWorkState As EnumCarRunState '状态
    Public Property totalWorkTime As Long '时间
    Public Property workStateList As New List(Of ClassWorkState)
    Public Property vehicleNo As String
    Public Sub New()
        With Me
            ' A new report starts as idle with the engine off, all totals at zero and an empty
            ' vehicle number.
            .CurrentWorkState = EnumCarRunState.怠速
            .IsPowerOn = EnumIsPowerOn.熄火
            .totalDistance = 0
            .totalOil = 0
            .totalWorkTime = 0
            .vehicleNo = ""
        End With
    End Sub
End Class
