Namespace GBPlatform
    ''' <summary>
    ''' UInteger report strategy: 0 timed, 1 by distance, 2 both.
    ''' </summary>
    Public Enum EnumGBPositonUpType As UInteger
        定时汇报 = 0
        定距汇报 = 1
        定时和定距汇报 = 2
    End Enum
End Namespace
