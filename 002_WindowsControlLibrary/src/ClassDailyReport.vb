''' <summary>
''' Serializable report positions for start, end and max points, each as longitude, latitude and
''' matching address text.
''' </summary>
<Serializable()>
Public Class ClassDailyReport
    Public Property longititude As Decimal
    Public Property latitude As Decimal
    Public Property endLng As Decimal
    Public Property endLat As Decimal
    Public Property maxLng As Decimal
    Public Property maxLat As Decimal
    Public Property startAddr As String = ""
    Public Property endAddr As String = ""
    Public Property maxAddr As String = ""
End Class
