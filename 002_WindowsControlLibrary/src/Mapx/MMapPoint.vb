Namespace Mapx
    ''' <summary>
    ''' Serializable pair of Double coordinates; the parameterless constructor leaves both at zero.
    ''' </summary>
    <Serializable()>
    Public Class MMapPoint
        Public Sub New()
        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public Property X As Double
        Public Property Y As Double
    End Class
End Namespace
