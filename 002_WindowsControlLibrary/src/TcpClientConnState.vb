''' <summary>
''' Pairs a TITCP connection with its EnumConnectState value.
''' </summary>
Public Class TcpClientConnState
    Public Property SocketConnState As EnumConnectState
    Public Property Itcp As TITCP
End Class
