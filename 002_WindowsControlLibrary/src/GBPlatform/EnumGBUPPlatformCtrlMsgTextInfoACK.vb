Namespace GBPlatform
    ''' <summary>
    ''' Text delivery result byte: 0 delivered, 1 failed.
    ''' </summary>
    Public Enum EnumGBUPPlatformCtrlMsgTextInfoACK As Byte
        下发成功 = 0
        下发失败 = 1
    End Enum
End Namespace
