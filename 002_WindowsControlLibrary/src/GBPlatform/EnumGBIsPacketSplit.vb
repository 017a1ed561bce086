Namespace GBPlatform
''' <summary>
''' Packet split flag: 0 single packet, 1 split; BatchSendMsg passes 0.
''' </summary>
Public Enum EnumGBIsPacketSplit As Byte
    短消息不需分包 = 0
    长消息需分包 = 1
End Enum
End Namespace
