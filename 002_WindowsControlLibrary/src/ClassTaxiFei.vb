''' <summary>
''' Holds a company's balance together with the operator, terminal, vehicle and acknowledgement
''' count of an operation.
''' </summary>
Public Class ClassTaxiFei
    Public Property companyId As String
    Public Property yuE As Decimal
    Public Property operateUser As String
    Public Property oprDate As Date
    Public Property oprIp As String
    Public Property tid As String
    Public Property vno As String
    Public Property ackCount As Integer
End Class
