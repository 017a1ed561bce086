Namespace GBPlatform
    ''' <summary>
    ''' Describes a rectangle region and turns it into a byte payload through ToBytes. SetType and a
    ''' fixed byte of value 1 come first, then RegionID, RegionProperty and the two corner
    ''' coordinates. Optional blocks follow under the same rule as the polygon region: bit 0 adds
    ''' BCD start and end times, and bit 1 adds max speed and overspeed time.
    ''' </summary>
    Public Class ClassRectangleRegion
        Public Property SetType As Byte
        Public Property RegionID As UInteger
        Public Property RegionProperty As UShort
        Public Property LeftTopLat As UInteger
        Public Property LeftTopLng As UInteger
        Public Property RightBottomLat As UInteger
        Public Property RightBottomLng As UInteger
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property MaxSpeed As UShort
        Public Property OverSpeedTime As Byte

        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                b.Add(SetType)
                ' This byte is always 1, whatever the properties hold.
                b.Add(1)
                b.AddRange(ConvertInt32ToArray(RegionID))
                b.AddRange(ConvertShortToArray(RegionProperty))
                ' Corner order is left-top latitude, left-top longitude, right-bottom latitude,
                ' right-bottom longitude.
                b.AddRange(ConvertInt32ToArray(LeftTopLat))
                b.AddRange(ConvertInt32ToArray(LeftTopLng))
                b.AddRange(ConvertInt32ToArray(RightBottomLat))
                b.AddRange(ConvertInt32ToArray(RightBottomLng))
                If (RegionProperty And 1) = 1 Then
                    b.AddRange(ConvertDateToBcd(StartTime))
                    b.AddRange(ConvertDateToBcd(EndTime))
                End If
                ' Example: RegionProperty = 2 skips the times and writes MaxSpeed and
                ' OverSpeedTime straight after the corners.
                If (RegionProperty And 2) = 2 Then
                    b.AddRange(ConvertShortToArray(MaxSpeed))
                    b.Add(OverSpeedTime)
                End If
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassRectangleRegion_ToBytes")
            End Try
            ' Nothing is returned only when an exception was logged.
            Return Nothing
        End Function
    End Class
End Namespace
