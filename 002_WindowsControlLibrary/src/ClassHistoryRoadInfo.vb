''' <summary>
''' Serializable row of the HistoryRoadInfo table: a route between departure and destination with
''' distance, duration, dates, point data, vehicle, goods and price details. Dates start at
''' construction time, strings start empty and roadPoints starts as an empty array, so a new object
''' has no Nothing fields.
''' </summary>
<Serializable()>
Public Class ClassHistoryRoadInfo
    Public Property sn As Integer
    Public Property roadName As String = ""
    Public Property departure As String = ""
    Public Property destination As String = ""
    Public Property distance As Double
    Public Property duration As Integer
    Public Property startDate As Date = Now
    Public Property endDate As Date = Now
    Public Property createDate As Date = Now
    Public Property roadPoints As Byte() = {}
    Public Property terminalid As String = ""
    Public Property vehicleno As String = ""
    Public Property send_Company As String = ""
    Public Property distanceInPrice As Double
    Public Property set_Price As Decimal
    Public Property goods_name As String = ""
    Public Property goods_description As String = ""
    Public Property details As String = ""
    Public Property category_type As Integer
    Public Property isBest As Integer
End Class
