Namespace GBPlatform
    ''' <summary>
    ''' Plain driver record: the strings start empty and endDate starts as Date's default value.
    ''' </summary>
    Public Class ClassDriver
        Public Property DriverName As String = ""
        Public Property DriverZhengShu As String = ""
        Public Property zhengShuOrg As String = ""
        Public Property DriverCardId As String = ""
        Public Property endDate As Date
    End Class
End Namespace
