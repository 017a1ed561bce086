''' <summary>
''' Serializable pair of start and current coordinates with their addresses, which start empty.
''' </summary>
<Serializable()>
Public Class ClassZenrirenOnlineFiveDataReport
    Public Property beginLng As Decimal
    Public Property beginLat As Decimal
    Public Property curLng As Decimal
    Public Property curlat As Decimal
    Public Property beginAddr As String = ""
    Public Property currentAddr As String = ""
End Class
