Namespace GBPlatform
    ''' <summary>
    ''' UInteger answer policy: 0 always auto-answer, 1 auto-answer only while ACC is on.
    ''' </summary>
    Public Enum EnumGBTerminalPhoneAction As UInteger
        自动接听 = 0
        ACC_ON时自动接听_OFF时手动接听 = 1
    End Enum
End Namespace
