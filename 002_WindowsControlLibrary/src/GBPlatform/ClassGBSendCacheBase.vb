Namespace GBPlatform
    ''' <summary>
    ''' One cached outgoing frame. CreateTime is stamped with the local time when the object is
    ''' constructed.
    ''' </summary>
    Public Class ClassGBSendCacheBase
        Public Property SimCard As String = ""
        Public Property SendBytes As Byte()
        Public Property SerialNo As UShort
        Public Property MsgId As EnumGBMsgDefine
        Public Property CreateTime As Date = Now
    End Class
End Namespace
