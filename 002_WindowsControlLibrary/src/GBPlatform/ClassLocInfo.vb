Namespace GBPlatform
    ''' <summary>
    ''' Holds one cell-location sample; CurrentTime defaults to the local time when the instance is
    ''' created.
    ''' </summary>
    Public Class ClassLocInfo
        Public Property CurrentTime As Date = Now
        Public Property MCC As Integer
        Public Property MNC As EnumChinaTelcom
        Public Property ILocSub As UInteger
        Public Property ILocCell As UInteger
    End Class
End Namespace
