''' <summary>
''' Holds one taxi trip: start and end times, positions and addresses, distances, fares, trade type,
''' wait seconds, license fields, and call and rating fields. Strings default to empty and dates to
''' the construction time, and the class is serializable.
''' </summary>
<Serializable()>
Public Class ClassTaxiRunningInfo
    Public Property terminalID As String = ""
    Public Property vehicleNo As String = ""
    Public Property beginDate As Date = Now
    Public Property endDate As Date = Now
    Public Property createDate As Date = Now
    Public Property startLng As Decimal
    Public Property startLat As Decimal
    Public Property endLng As Decimal
    Public Property endLat As Decimal
    Public Property startAddr As String = ""
    Public Property endAddr As String = ""
    Public Property countDistance As Decimal
    Public Property loadOffDistance As Decimal
    Public Property currentCarNumber As Integer
    Public Property extendFei As Decimal
    Public Property tradeFei As Decimal
    Public Property tradeType As Integer
    Public Property weiTimeSecond As Integer
    Public Property yingYunZheng As String = ""
    Public Property yingYunID As Integer
    Public Property zhiGeZheng As String = ""
    Public Property dianZhaoID As Integer
    Public Property pingJia As Integer
    ''' <summary>
    ''' ClassTaxiRunningInfoManager.Insert writes every field here except pingJiaID.
    ''' </summary>
    Public Property pingJiaID As UInteger
End Class
