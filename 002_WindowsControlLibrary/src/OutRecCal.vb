''' <summary>
''' One computed result for a point: its distance, point and vehicle numbers, a zone alert setting,
''' and two location flags.
''' </summary>
Public Class OutRecCal

    Public Property Distance As Single

    Public Property Ptsn As Integer
    Public Property PtName As String
    Public Property Vsn As Integer
    Public Property pas As New ClassZoneAlertSet

    Public Property IsInLine As Boolean
    Public Property IsBusStation As Boolean

End Class
