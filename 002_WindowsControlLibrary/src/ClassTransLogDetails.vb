''' <summary>
''' Detail row tied to a parent record through transLogIndex, holding in and out weight, oil and
''' time readings for a zone, plus start and end coordinates. The constructor sets the indexes and
''' sn to -1, the numbers to 0, the strings to empty and the dates to now, and the coordinates keep
''' their default of 0. ClassTransLogDetailsManager stores and reads back only part of these fields.
''' </summary>
Public Class ClassTransLogDetails
    Public Sub New()
        With Me
            .createDate = Now()
            .inDate = Now()
            .inOil = 0
            .inWeight = 0
            .outDate = Now()
            .outOil = 0
            .outWeight = 0
            .sn = -1
            .transLogIndex = -1
            .zoneName = ""
            .runIndex = -1
            .endZoneName = ""
            .materialName = ""
        End With
    End Sub
    Public Property materialName As String
    Public Property lat As Decimal
    Public Property lng As Decimal

    Public Property endLat As Decimal
    Public Property endLng As Decimal
    Public Property runIndex As Integer
    Public Property createDate As DateTime
    Public Property outOil As Decimal
    Public Property inOil As Decimal

    Public Property outDate As DateTime
    Public Property inDate As DateTime

    Public Property outWeight As Decimal
    Public Property inWeight As Decimal

    Public Property zoneName As String
    Public Property endZoneName As String

    Public Property transLogIndex As Integer
    Public Property sn As Integer
End Class
