Namespace Voice
''' <summary>
''' A plain holder for one app command: its type, client and device kind, sender address, raw bytes,
''' serial number and terminal id.
''' </summary>
Public Class ClassAppCommBasic
    Public Property cmd As EnumAppUdpCmd
    Public Property cuserType As EnumClientUserType
    Public Property deviceType As EnumAccessDeviceType
    Public Property ip As String = ""
    Public Property port As Integer
    Public Property recBytes As Byte() = {}
    Public Property serialNo As UShort
    Public Property tidImei As String = ""
End Class
End Namespace
