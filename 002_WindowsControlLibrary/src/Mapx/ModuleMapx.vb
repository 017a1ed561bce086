Namespace Mapx
    ''' <summary>
    ''' Geographic helpers on longitude and latitude in degrees. CorrectLngLat shifts a point by the
    ''' GCJ-02 offset built from TransformLat and TransformLng. GetDistance gives the great-circle
    ''' distance in kilometres, either between two points or along a ClassSendMsg track.
    ''' GetDegreeCoordinates builds a square of corners around a centre point. Distances and the
    ''' square use the same EarthRadiusKm sphere, so their kilometres agree.
    ''' </summary>
    Public Module ModuleMapx
        Private Const EarthRadiusKm As Double = 6378.137
        ''' <summary>
        ''' Semi-major axis in metres and eccentricity squared of the ellipsoid in the GCJ-02
        ''' formula, which CorrectLngLat uses to turn metre offsets into degrees.
        ''' </summary>
        Private Const GcjA As Double = 6378245.0
        Private Const GcjEE As Double = 0.00669342162296594

        Public Sub CorrectLngLat(ByVal mapType As EnumIsGoogleMap, ByRef lng As Double, ByRef lat As Double)
            Select Case mapType
                Case EnumIsGoogleMap.cGCJ02
                    ' Points outside this box are returned unchanged.
                    If lng < 72.004 OrElse lng > 137.8347 OrElse lat < 0.8293 OrElse lat > 55.8271 Then Exit Sub
                    Dim dLat As Double = TransformLat(lng - 105.0, lat - 35.0)
                    Dim dLng As Double = TransformLng(lng - 105.0, lat - 35.0)
                    Dim radLat As Double = lat / 180.0 * Math.PI
                    Dim magic As Double = Math.Sin(radLat)
                    magic = 1 - GcjEE * magic * magic
                    Dim sqrtMagic As Double = Math.Sqrt(magic)
                    ' Divides by the meridian radius a(1 − e²)/W³, where W = sqrtMagic, to turn
                    ' the latitude offset into degrees. The next line does the same for longitude
                    ' using the parallel radius a·cos φ / W.
                    dLat = (dLat * 180.0) / ((GcjA * (1 - GcjEE)) / (magic * sqrtMagic) * Math.PI)
                    dLng = (dLng * 180.0) / (GcjA / sqrtMagic * Math.Cos(radLat) * Math.PI)
                    lat += dLat
                    lng += dLng
            End Select
        End Sub

        Private Function TransformLat(ByVal x As Double, ByVal y As Double) As Double
            Dim r As Double = -100.0 + 2.0 * x + 3.0 * y + 0.2 * y * y + 0.1 * x * y + 0.2 * Math.Sqrt(Math.Abs(x))
            r += (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0
            r += (20.0 * Math.Sin(y * Math.PI) + 40.0 * Math.Sin(y / 3.0 * Math.PI)) * 2.0 / 3.0
            r += (160.0 * Math.Sin(y / 12.0 * Math.PI) + 320 * Math.Sin(y * Math.PI / 30.0)) * 2.0 / 3.0
            Return r
        End Function

        Private Function TransformLng(ByVal x As Double, ByVal y As Double) As Double
            Dim r As Double = 300.0 + x + 2.0 * y + 0.1 * x * x + 0.1 * x * y + 0.1 * Math.Sqrt(Math.Abs(x))
            r += (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0
            r += (20.0 * Math.Sin(x * Math.PI) + 40.0 * Math.Sin(x / 3.0 * Math.PI)) * 2.0 / 3.0
            r += (150.0 * Math.Sin(x / 12.0 * Math.PI) + 300.0 * Math.Sin(x / 30.0 * Math.PI)) * 2.0 / 3.0
            Return r
        End Function

        Public Function GetDistance(ByVal lng1 As Double, ByVal lat1 As Double, ByVal lng2 As Double, ByVal lat2 As Double) As Double
            Dim radLat1 As Double = lat1 * Math.PI / 180.0
            Dim radLat2 As Double = lat2 * Math.PI / 180.0
            Dim a As Double = radLat1 - radLat2
            Dim b As Double = (lng1 - lng2) * Math.PI / 180.0
            ' Haversine formula: two points one degree of latitude apart give s = π/180, which is
            ' about 111.32 km.
            Dim s As Double = 2 * Math.Asin(Math.Sqrt(Math.Pow(Math.Sin(a / 2), 2) + Math.Cos(radLat1) * Math.Cos(radLat2) * Math.Pow(Math.Sin(b / 2), 2)))
            Return s * EarthRadiusKm
        End Function

        Public Function GetDistance(ByVal smList As List(Of ClassSendMsg)) As Double
            Dim d As Double = 0
            If smList Is Nothing Then Return d
            ' Sums the legs between consecutive points, so three points give two legs, and a list
            ' with fewer than two items gives 0.
            For i As Integer = 1 To smList.Count - 1
                d += GetDistance(smList(i - 1).MyRecLongtitude, smList(i - 1).MyRecLatitude, smList(i).MyRecLongtitude, smList(i).MyRecLatitude)
            Next
            Return d
        End Function

        Public Function GetDegreeCoordinates(ByVal lng As Double, ByVal lat As Double, ByVal distanceKm As Double, ByVal pointCount As Integer) As MMapPoint()
            Dim dLat As Double = distanceKm / EarthRadiusKm * 180.0 / Math.PI
            ' A degree of longitude shrinks with cos(lat). For 1 km, dLat ≈ 0.008983°, and at
            ' latitude 60° dLng ≈ 0.017966°.
            Dim dLng As Double = dLat / Math.Cos(lat * Math.PI / 180.0)
            Dim corners() As MMapPoint = {New MMapPoint(lng - dLng, lat + dLat), New MMapPoint(lng + dLng, lat + dLat), New MMapPoint(lng + dLng, lat - dLat), New MMapPoint(lng - dLng, lat - dLat)}
            ' Corners run top-left, top-right, bottom-right, bottom-left. A smaller pointCount
            ' keeps only the first corners, a negative one gives an empty array, and a larger one
            ' still returns four.
            If pointCount < corners.Length Then Array.Resize(corners, Math.Max(pointCount, 0))
            Return corners
        End Function
    End Module
End Namespace
