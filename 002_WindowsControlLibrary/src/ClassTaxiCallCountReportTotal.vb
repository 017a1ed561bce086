''' <summary>
''' Groups the per-source call counts for one date with a total entry and an untyped tag.
''' </summary>
Public Class ClassTaxiCallCountReportTotal
    Public Property callDate As Date = Now
    Public Property details As New List(Of ClassTaxiCallCountReport)
    Public Property totalReport As New ClassTaxiCallCountReport
    Public Property tag As Object
End Class
