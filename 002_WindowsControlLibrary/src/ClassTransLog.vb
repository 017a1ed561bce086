' Holds one transport record: load and unload sites, times and coordinates, material, weight,
' price and a list of ClassTransLogDetails rows. The constructor gives each stored field a
' starting value (zero, empty string, current time, sn of -1), so a new object holds no Nothing
' strings. totalSize and totalTime are worked out from other fields on every read, and their
' setters discard the value, so writing them by hand or from JSON changes nothing.
Imports Newtonsoft.Json

Public Class ClassTransLog
    Public Sub New()
        createDate = Now()
        distance = 0
        loadDate = Now()
        loadSite = ""
        materialDensity = 0
        materialName = ""
        sn = -1
        totalPrice = 0
        unloadDate = Now()
        unLoadSite = ""
        vehicleNo = ""
        weight = 0
        logDetails = New List(Of ClassTransLogDetails)
        loadLng = 0
        loadLat = 0
        unloadLng = 0
        unloadLat = 0
    End Sub
    Public Property unloadLat As Decimal
    Public Property unloadLng As Decimal
    Public Property loadLat As Decimal
    Public Property loadLng As Decimal
    Public Property logDetails As List(Of ClassTransLogDetails) = New List(Of ClassTransLogDetails)
    Public Property createDate As DateTime
    Public Property totalPrice As Decimal
    Public Property materialDensity As Decimal
    Public Property totalSize As Decimal
        Get
            ' Volume from weight and density: weight 30 and materialDensity 1.5 give 20. A zero
            ' density returns 0, because Decimal division by zero would throw.
            If materialDensity <> 0 Then
                Return weight / materialDensity
            End If
            Return 0
        End Get
        Set(value As Decimal)

        End Set
    End Property

    ''' <summary>
    ''' 重量 单位 吨
    ''' </summary>
    Public Property weight As Decimal

    Public Property distance As Decimal

    Public Property materialName As String

    Public Property unloadDate As DateTime
    Public Property unLoadSite As String


    Public Property loadDate As DateTime
    Public Property loadSite As String

    Public Property vehicleNo As String
    Public Property sn As Integer
    ''' <summary>
    ''' 总耗时 单位 分钟
    ''' </summary>
    Public Property totalTime As Decimal
        Get
            ' Counts the minute boundaries crossed, not the elapsed seconds divided by 60. A load
            ' at 10:00:50 and an unload at 10:01:10 give 1, and an unload before the load gives a
            ' negative value.
            Return DateDiff(DateInterval.Minute, loadDate, unloadDate)
        End Get
        Set(value As Decimal)

        End Set
    End Property
    Public Overrides Function ToString() As String
        With Me
            ' Coordinates, logDetails and totalTime are left out, and totalSize is computed at
            ' call time.
            Return String.Format("createDate:{0},distance:{1},loadDate:{2},loadSite:{3},materialDensity:{4},materialName:{5},sn:{6},totalPrice:{7},totalSize:{8},unloadDate:{9},unLoadSite:{10},vehicleNo:{11},weight:{12}",
               .createDate, .distance, .loadDate, .loadSite, .materialDensity, .materialName, .sn, .totalPrice, .totalSize, .unloadDate, .unLoadSite, .vehicleNo, .weight)
        End With
    End Function
End Class
