' Groups a vehicle control reply: answered serial number, position report and control state.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVehicleControlACK
    Public Property AckSerialNo As UShort
    Public Property PositionInfo As ClassGBBasicPositionInfo
    Public Property VehicleControl As ClassGBVehicleControl
End Class

End Namespace
