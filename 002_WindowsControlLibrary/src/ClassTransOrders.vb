' Holds one transport order row: vehicle, departure and destination addresses, order number,
' serial and creation time, plus an operation state. New starts every string empty and createDate
' at now.
Imports ClassLibraryGB
Public Class ClassTransOrders
    Property oprState As EnumDatabaseOprState
    Public Sub New()
        With Me
            .createDate = Now
            .departAddr = ""
            .destAddr = ""
            .orderNo = ""
            .vehicleNo = ""
        End With
    End Sub
    Public Property sn As Integer
    Public Property vehicleNo As String
    Public Property departAddr As String
    Public Property destAddr As String
    Public Property orderNo As String
    Public Property createDate As Date
End Class
