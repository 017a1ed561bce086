Namespace GBPlatform
    ''' <summary>
    ''' Text message flag bits; the values are distinct bits, so they can be ORed together.
    ''' </summary>
    Public Enum EnumGBTextMsgFlag As Byte
        紧急 = 1
        终端显示器显示 = 4
        终端TTS播读 = 8
        广告屏显示 = &H10
        CAN故障码信息 = &H20
    End Enum
End Namespace
