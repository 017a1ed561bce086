Namespace GBPlatform
    Public Class ClassCircleRegion
        Public Property SetType As Byte
        Public Property RegionID As UInteger
        Public Property RegionProperty As UShort
        Public Property CenterLat As UInteger
        Public Property CenterLng As UInteger
        Public Property Radius As UInteger
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property MaxSpeed As UShort
        Public Property OverSpeedTime As Byte

        ''' <summary>
        ''' Builds the payload for one circular region by appending the fields in a fixed order. Its
        ''' length depends on the RegionProperty bits tested below. Returns Nothing after a logged
        ''' failure, so callers must check the result before sending.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                b.Add(SetType)
                ' A fixed byte 1 follows SetType, and exactly one region's fields are written
                ' after it.
                b.Add(1)
                b.AddRange(ConvertInt32ToArray(RegionID))
                b.AddRange(ConvertShortToArray(RegionProperty))
                b.AddRange(ConvertInt32ToArray(CenterLat))
                b.AddRange(ConvertInt32ToArray(CenterLng))
                b.AddRange(ConvertInt32ToArray(Radius))
                ' Bit 0 of RegionProperty controls the start and end times. For example,
                ' RegionProperty 3 writes both times and the speed block, 2 writes only the speed
                ' block, and 0 writes neither.
                If (RegionProperty And 1) = 1 Then
                    b.AddRange(ConvertDateToBcd(StartTime))
                    b.AddRange(ConvertDateToBcd(EndTime))
                End If
                ' Bit 1 controls MaxSpeed and OverSpeedTime. Other bits change nothing here beyond
                ' their own value inside RegionProperty.
                If (RegionProperty And 2) = 2 Then
                    b.AddRange(ConvertShortToArray(MaxSpeed))
                    b.Add(OverSpeedTime)
                End If
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassCircleRegion_ToBytes")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
