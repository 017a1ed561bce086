Namespace GBPlatform
    ''' <summary>
    ''' Describes a polygon region and turns it into a byte payload through ToBytes. The bits of
    ''' RegionProperty choose the optional fields: bit 0 adds start and end times as BCD, and bit 1
    ''' adds max speed and overspeed time. The vertex count and then each vertex follow.
    ''' </summary>
    Public Class ClassPolyGon
        Public Property RegionID As UInteger
        Public Property RegionProperty As UShort
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property MaxSpeed As UShort
        Public Property OverSpeedTime As Byte
        Public Property Points As New List(Of Point)

        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                b.AddRange(ConvertInt32ToArray(RegionID))
                b.AddRange(ConvertShortToArray(RegionProperty))
                ' With RegionProperty = 3 both optional blocks are written; with 0 the point count
                ' follows the property directly.
                If (RegionProperty And 1) = 1 Then
                    b.AddRange(ConvertDateToBcd(StartTime))
                    b.AddRange(ConvertDateToBcd(EndTime))
                End If
                If (RegionProperty And 2) = 2 Then
                    b.AddRange(ConvertShortToArray(MaxSpeed))
                    b.Add(OverSpeedTime)
                End If
                b.AddRange(ConvertShortToArray(Points.Count))
                For Each p As Point In Points
                    ' Each vertex is written Y first, then X.
                    b.AddRange(ConvertInt32ToArray(p.Y))
                    b.AddRange(ConvertInt32ToArray(p.X))
                Next
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassPolyGon_ToBytes")
            End Try
            ' Reached only after a logged exception, so callers get Nothing instead of a partial
            ' payload.
            Return Nothing
        End Function
    End Class
End Namespace
