Namespace GBPlatform
    ''' <summary>
    ''' Door lock state: 0 unlocked, 1 locked.
    ''' </summary>
    Public Enum EnumGBDoorLockStatus As Byte
        车门解锁 = 0
        车门加锁 = 1
    End Enum
End Namespace
