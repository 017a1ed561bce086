Namespace GBPlatform
    ''' <summary>
    ''' Indices 0 to 3 that enable time slots 1 to 4.
    ''' </summary>
    Public Enum EnumGBVideoWakeupOnHourEnableFlag As Byte
        时间段1启用 = 0
        时间段2启用 = 1
        时间段3启用 = 2
        时间段4启用 = 3
    End Enum
End Namespace
