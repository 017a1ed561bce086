' Holds one weather-alert user row; sn stays -1 until filled from a database row.
Namespace ZenriRen
Public Class ClassZenrirenWeatherAlertUser
    Public Property userName As String = ""
    Public Property phone As String = ""
    Public Property userRole As EnumZenriRenUserRole
    Public Property accountName As String = ""
    Public Property sn As Integer = -1
End Class
End Namespace
