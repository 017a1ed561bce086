''' <summary>
''' Describes one fee record: the fee and its type, the related call, driver and passenger payment
''' status, and the balance, operator and terminal details.
''' </summary>
Public Class ClassTaxiFeiRecord
    Public Property id As Integer
    Public Property companyId As String
    Public Property yuE As Double
    Public Property operateUser As String
    Public Property oprDate As Date
    Public Property oprIp As String
    Public Property tid As String
    Public Property vno As String
    Public Property ackCount As Integer
    Public Property fei As Decimal
    Public Property feiType As EnumTaxiFeiType
    Public Property addr As String
    Public Property callID As Integer
    Public Property callPhone As String
    Public Property driverPayStatus As EnumPayStatus
    Public Property passengerPayStatus As EnumPayStatus
End Class
