Namespace GBPlatform
    ''' <summary>
    ''' Describes a road as a list of points and turns it into bytes with ToBytes. RoadID and
    ''' RoadProperty come first, with BCD start and end times only when bit 0 of RoadProperty is
    ''' set. A point count follows, then each point. Each point's SectionProperty controls that
    ''' point's optional fields: bit 0 adds the long and short time values, and bit 1 adds max speed
    ''' and overspeed time.
    ''' </summary>
    Public Class ClassRoad
        ''' <summary>
        ''' One point of the road. Its optional fields are written only when the matching
        ''' SectionProperty bit is set.
        ''' </summary>
        Public Class ClassRoadPoint
            Public Property PointID As UInteger
            Public Property SectionID As UInteger
            Public Property Lat As UInteger
            Public Property Lng As UInteger
            Public Property Width As Byte
            Public Property SectionProperty As Byte
            Public Property LongTime As UShort
            Public Property ShortTime As UShort
            Public Property MaxSpeed As UShort
            Public Property OverSpeedTime As Byte
        End Class

        Public Property RoadID As UInteger
        Public Property RoadProperty As UShort
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Points As New List(Of ClassRoadPoint)

        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                b.AddRange(ConvertInt32ToArray(RoadID))
                b.AddRange(ConvertShortToArray(RoadProperty))
                ' Only bit 0 is checked at road level; the road itself has no speed block.
                If (RoadProperty And 1) = 1 Then
                    b.AddRange(ConvertDateToBcd(StartTime))
                    b.AddRange(ConvertDateToBcd(EndTime))
                End If
                b.AddRange(ConvertShortToArray(Points.Count))
                For Each p As ClassRoadPoint In Points
                    ' Fixed part of each point: PointID, SectionID, Lat, Lng, then the Width and
                    ' SectionProperty bytes.
                    b.AddRange(ConvertInt32ToArray(p.PointID))
                    b.AddRange(ConvertInt32ToArray(p.SectionID))
                    b.AddRange(ConvertInt32ToArray(p.Lat))
                    b.AddRange(ConvertInt32ToArray(p.Lng))
                    b.Add(p.Width)
                    b.Add(p.SectionProperty)
                    ' Example: SectionProperty = 3 writes both time values and the speed block; 0
                    ' ends the point after its SectionProperty byte.
                    If (p.SectionProperty And 1) = 1 Then
                        b.AddRange(ConvertShortToArray(p.LongTime))
                        b.AddRange(ConvertShortToArray(p.ShortTime))
                    End If
                    If (p.SectionProperty And 2) = 2 Then
                        b.AddRange(ConvertShortToArray(p.MaxSpeed))
                        b.Add(p.OverSpeedTime)
                    End If
                Next
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRoad_ToBytes")
            End Try
            ' Reached only after a logged exception, so callers must handle Nothing.
            Return Nothing
        End Function
    End Class
End Namespace
