''' <summary>
''' Holds the two values given to its constructor, a caller identifier string and a target channel
''' byte, as settable properties.
''' </summary>
Public Class ClassTaxiChairman

    Public Sub New(ByVal tid As String, ByVal targetChannel As Byte)
        With Me
            .tid = tid
            .TargetChannel = targetChannel
        End With
    End Sub

#Region "对讲目标"
    Public Property TargetChannel() As Byte
#End Region

#Region "发起方通道号"
    ''' <summary>
    ''' 发起方通道号
    ''' </summary>
    Public Property tid As String
#End Region


End Class
