''' <summary>
''' Holds the number of calls counted for one call source type.
''' </summary>
Public Class ClassTaxiCallCountReport
    Public Property callCount As Integer
    Public Property callSrc As EnumAccessDeviceType
End Class
