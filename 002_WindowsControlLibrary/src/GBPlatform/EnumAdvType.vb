Namespace GBPlatform
    ''' <summary>
    ''' Byte codes for message kind: 1 text, 2 phone notice, 3 topic notice.
    ''' </summary>
    Public Enum EnumAdvType As Byte
        文本信息 = 1
        电话通知 = 2
        议题通知 = 3
    End Enum
End Namespace
