Namespace GBPlatform
    ''' <summary>
    ''' Fields of one protocol message plus the connection and a free Tag. Msgbody starts as an
    ''' empty array, and ToString shows it as hyphenated hex, so {1,255} appears as 01-FF.
    ''' </summary>
    Public Class ClassGBMsgContent
        Public Property MsgID As EnumGBMsgDefine
        Public Property MsgLen As UShort
        Public Property EnCrypt As EnumGBIsEncrypt = EnumGBIsEncrypt.无加密
        Public Property IsSplit As EnumGBIsPacketSplit = EnumGBIsPacketSplit.短消息不需分包
        Public Property SimCard As String = ""
        Public Property SerialNo As UShort
        Public Property SubPacketTotal As UShort
        Public Property SubPacketSerialNo As UShort
        Public Property Msgbody As Byte() = {}
        Public Property TITCP As TITCP
        Public Property Tag As Object

        Public Overrides Function ToString() As String
            ' The If guards against Msgbody being set to Nothing after construction.
            Return String.Format("MsgID:{0},SimCard:{1},SerialNo:{2},MsgLen:{3},IsSplit:{4},EnCrypt:{5},SubPacket:{6}/{7},Msgbody:{8}", MsgID, SimCard, SerialNo, MsgLen, IsSplit, EnCrypt, SubPacketSerialNo, SubPacketTotal, BitConverter.ToString(If(Msgbody, New Byte() {})))
        End Function
    End Class
End Namespace
