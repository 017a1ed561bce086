Namespace ZenriRen
''' <summary>
''' One ZenriRenTransitCategory row, filled by GetClassByLineID; every property starts as an empty
''' string rather than Nothing.
''' </summary>
Public Class ClassZenriRenTransitCategory
    Public Property Line_Id As String = ""
    Public Property OutTransitCarrier As String = ""
    Public Property OutTransitImei As String = ""
    Public Property OutTransitVehicleNo As String = ""
    Public Property OutTransitTerminalid As String = ""
    Public Property OutTransitMan As String = ""
End Class
End Namespace
