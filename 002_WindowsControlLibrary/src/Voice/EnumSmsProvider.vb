Namespace Voice
    ''' <summary>
    ''' Byte-backed; ObsetSMS is 0 and 中联绿森软件 takes 1.
    ''' </summary>
    Public Enum EnumSmsProvider As Byte
        ObsetSMS = 0
        中联绿森软件
    End Enum
End Namespace
