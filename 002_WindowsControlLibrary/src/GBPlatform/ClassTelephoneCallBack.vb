Namespace GBPlatform
    ''' <summary>
    ''' Holds CallType: 0 for a normal call, 1 for listening.
    ''' </summary>
    Public Class ClassTelephoneCallBack
        Public Enum CallType As Byte
            普通通话 = 0
            监听 = 1
        End Enum
    End Class
End Namespace
