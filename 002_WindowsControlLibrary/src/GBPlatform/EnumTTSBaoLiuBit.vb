Namespace GBPlatform
    ''' <summary>
    ''' Single value 0: all content is read out by TTS.
    ''' </summary>
    Public Enum EnumTTSBaoLiuBit As Byte
        均TTS合成播报 = 0
    End Enum
End Namespace
