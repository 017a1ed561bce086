Namespace Voice
    ''' <summary>
    ''' Describes one driver's grab of a call: call index, connection, terminal, vehicle, driver,
    ''' position and the original data. It is passed to the grab events of ClassTaxiVoiceUserID.
    ''' </summary>
    Public Class ClassCallAckVehicle
        Public Property callIndex As UInt16
        Public Property itcp As TITCP
        Public Property tid As String = ""
        Public Property oriData As Byte() = New Byte() {}
        Public Property callPhoneNum As String = ""
        Public Property vno As String = ""
        Public Property driverPhoneNum As String = ""
        Public Property driverName As String = ""
        Public Property lng As Decimal
        Public Property lat As Decimal
    End Class
End Namespace
