Namespace GBPlatform
    ''' <summary>
    ''' Ack flag: 0 needs acknowledgement, and Yes aliases it; 1 does not.
    ''' </summary>
    Public Enum EnumGBIsNeedAck As Byte
        需要确认 = 0
        不用确认 = 1
        Yes = 需要确认
    End Enum
End Namespace
