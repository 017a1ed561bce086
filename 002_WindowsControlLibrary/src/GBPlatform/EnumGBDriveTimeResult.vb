Namespace GBPlatform
    ''' <summary>
    ''' Driving time check result: 0 too short, 1 too long.
    ''' </summary>
    Public Enum EnumGBDriveTimeResult As Byte
        不足 = 0
        过长 = 1
    End Enum
End Namespace
