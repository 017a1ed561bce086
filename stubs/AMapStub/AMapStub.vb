' Stand-in for the AMap (GaoDe) web service API at restapi.amap.com, used to run and test the
' library's GaoDe classes here. Usage: AMapStub.exe PORT
' It keeps a small table of places and road segments of its own and answers
'   /v3/geocode/regeo?location=LNG,LAT&key=K[&extensions=all]  with the place nearest to the point
'     (formatted_address, addressComponent) and, with extensions=all, the places (pois), roads and
'     road intersections within 1000 m, each with the point's direction and distance from it;
'   /v3/assistant/inputtips?keywords=W&key=K[&city=C]  with the places whose name holds W, only
'     those whose province, city, district, citycode or adcode matches C when C is given.
' A request without a key gets status "0" and info INVALID_USER_KEY. Empty fields are written as
' [], as the service writes them.
Module AMapStub

    Private Class Place
        Public Id, Name, Type, Street, Number, Township, District, Adcode, City, Citycode, Province As String
        Public Lng, Lat As Double
        Public HasLocation As Boolean = True
    End Class

    Private Class Road
        Public Id, Name As String
        Public Lng1, Lat1, Lng2, Lat2 As Double
    End Class

    Private ReadOnly Places As Place() = {
        NewPlace("B001", "钟楼", "风景名胜", "东大街", "1号", "西一路街道", "碑林区", "610103", "西安市", "029", "陕西省", 108.947, 34.261),
        NewPlace("B002", "西安火车站", "交通设施服务", "环城北路东段", "1号", "解放门街道", "新城区", "610102", "西安市", "029", "陕西省", 108.96, 34.279),
        NewPlace("B003", "大雁塔", "风景名胜", "雁塔路", "2号", "大雁塔街道", "雁塔区", "610113", "西安市", "029", "陕西省", 108.964, 34.219),
        NewPlace("B004", "西安北站", "交通设施服务", "元朔路", "9号", "张家堡街道", "未央区", "610112", "西安市", "029", "陕西省", 108.939, 34.376),
        NewPlace("B005", "天安门", "风景名胜", "长安街", "1号", "东华门街道", "东城区", "110101", "", "010", "北京市", 116.3975, 39.9087),
        NewPlace("B006", "北京站", "交通设施服务", "毛家湾胡同", "13号", "建国门街道", "东城区", "110101", "", "010", "北京市", 116.427, 39.903),
        New Place With {.Id = "BL01", .Name = "游8路(钟楼-大雁塔)", .Type = "公交线路", .Street = "", .Number = "", .Township = "",
            .District = "碑林区", .Adcode = "610103", .City = "西安市", .Citycode = "029", .Province = "陕西省", .HasLocation = False}
    }

    Private ReadOnly Roads As Road() = {
        NewRoad("R001", "东大街", 108.947, 34.261, 108.97, 34.261),
        NewRoad("R002", "西大街", 108.918, 34.261, 108.947, 34.261),
        NewRoad("R003", "北大街", 108.947, 34.261, 108.947, 34.279),
        NewRoad("R004", "南大街", 108.947, 34.25, 108.947, 34.261),
        NewRoad("R005", "环城北路东段", 108.947, 34.278, 108.98, 34.278),
        NewRoad("R006", "解放路", 108.96, 34.261, 108.96, 34.278),
        NewRoad("R007", "雁塔路", 108.964, 34.22, 108.964, 34.255),
        NewRoad("R008", "元朔路", 108.925, 34.375, 108.955, 34.375),
        NewRoad("R009", "长安街", 116.37, 39.908, 116.43, 39.908)
    }

    Private ReadOnly Compass As String() = {"北", "东北", "东", "东南", "南", "西南", "西", "西北"}

    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/v3/", port))
        listener.Start()
        Console.WriteLine("AMap stand-in listening on 127.0.0.1:" & port)
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As JObject
            Try
                Dim q = System.Web.HttpUtility.ParseQueryString(ctx.Request.Url.Query, Encoding.UTF8)
                Dim path As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
                ' Any non-empty key passes here, whereas the real service also answers
                ' INVALID_USER_KEY for keys it does not recognise.
                If String.IsNullOrEmpty(q("key")) Then
                    answer = Failure("INVALID_USER_KEY", "10001")
                ElseIf path = "/v3/geocode/regeo" Then
                    answer = Regeo(q("location"), q("extensions") = "all")
                ElseIf path = "/v3/assistant/inputtips" Then
                    answer = InputTips(If(q("keywords"), ""), If(q("city"), ""))
                Else
                    status = 404
                    answer = Failure("UNKNOWN_SERVICE", "20003")
                End If
            Catch ex As Exception
                answer = Failure("INVALID_PARAMS", "20000")
            End Try
            Dim text As String = answer.ToString(Newtonsoft.Json.Formatting.None)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json;charset=UTF-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            Console.WriteLine(ctx.Request.Url.PathAndQuery & " -> " & text)
        End While
    End Sub

    Private Function Failure(ByVal info As String, ByVal infocode As String) As JObject
        Return New JObject From {{"status", "0"}, {"info", info}, {"infocode", infocode}}
    End Function

    Private Function Ok() As JObject
        Return New JObject From {{"status", "1"}, {"info", "OK"}, {"infocode", "10000"}}
    End Function

    Private Function Regeo(ByVal location As String, ByVal all As Boolean) As JObject
        Dim parts As String() = location.Split(","c)
        Dim lng As Double = Double.Parse(parts(0), CultureInfo.InvariantCulture)
        Dim lat As Double = Double.Parse(parts(1), CultureInfo.InvariantCulture)
        Dim located = Places.Where(Function(p) p.HasLocation).OrderBy(Function(p) Meters(p.Lng, p.Lat, lng, lat)).ToList()
        ' The nearest of the six located table entries is taken however far away the point is,
        ' unlike the real service, which describes the actual location.
        Dim nearest As Place = located(0)
        Dim component As New JObject From {
            {"country", "中国"}, {"province", nearest.Province}, {"city", V(nearest.City)}, {"citycode", nearest.Citycode},
            {"district", nearest.District}, {"adcode", nearest.Adcode}, {"township", nearest.Township},
            {"neighborhood", New JObject From {{"name", New JArray}, {"type", New JArray}}},
            {"building", New JObject From {{"name", New JArray}, {"type", New JArray}}},
            {"streetNumber", New JObject From {{"street", nearest.Street}, {"number", nearest.Number}, {"location", Loc(nearest.Lng, nearest.Lat)},
                {"direction", Direction(nearest.Lng, nearest.Lat, lng, lat)}, {"distance", Dist(Meters(nearest.Lng, nearest.Lat, lng, lat))}}},
            {"businessAreas", New JArray}
        }
        Dim regeocode As New JObject From {
            {"formatted_address", nearest.Province & nearest.City & nearest.District & nearest.Township & nearest.Name},
            {"addressComponent", component}
        }
        If all Then
            Dim pois As New JArray
            ' The 1000 m radius is fixed and any radius parameter is ignored; the real service
            ' accepts a radius from 0 to 3000 m, defaulting to 1000.
            For Each p In located.Where(Function(x) Meters(x.Lng, x.Lat, lng, lat) <= 1000)
                pois.Add(New JObject From {{"id", p.Id}, {"name", p.Name}, {"type", p.Type}, {"tel", New JArray}, {"address", V(p.Street & p.Number)},
                    {"location", Loc(p.Lng, p.Lat)}, {"direction", Direction(p.Lng, p.Lat, lng, lat)}, {"distance", Dist(Meters(p.Lng, p.Lat, lng, lat))}})
            Next
            Dim near As New List(Of Tuple(Of Double, JObject))
            For Each rd In Roads
                Dim n As Double() = NearestOnSegment(rd, lng, lat)
                Dim d As Double = Meters(n(0), n(1), lng, lat)
                If d <= 1000 Then near.Add(Tuple.Create(d, New JObject From {{"id", rd.Id}, {"name", rd.Name},
                    {"direction", Direction(n(0), n(1), lng, lat)}, {"distance", Dist(d)}, {"location", Loc(n(0), n(1))}}))
            Next
            Dim inters As New List(Of Tuple(Of Double, JObject))
            For i As Integer = 0 To Roads.Length - 1
                For j As Integer = i + 1 To Roads.Length - 1
                    Dim x As Double() = Crossing(Roads(i), Roads(j))
                    If x Is Nothing Then Continue For
                    Dim d As Double = Meters(x(0), x(1), lng, lat)
                    If d <= 1000 Then inters.Add(Tuple.Create(d, New JObject From {{"direction", Direction(x(0), x(1), lng, lat)}, {"distance", Dist(d)},
                        {"location", Loc(x(0), x(1))}, {"first_id", Roads(i).Id}, {"first_name", Roads(i).Name}, {"second_id", Roads(j).Id}, {"second_name", Roads(j).Name}}))
                Next
            Next
            regeocode("pois") = pois
            regeocode("roads") = New JArray(near.OrderBy(Function(t) t.Item1).Take(3).Select(Function(t) t.Item2))
            regeocode("roadinters") = New JArray(inters.OrderBy(Function(t) t.Item1).Take(1).Select(Function(t) t.Item2))
            regeocode("aois") = New JArray
        End If
        Dim answer As JObject = Ok()
        answer("regeocode") = regeocode
        Return answer
    End Function

    Private Function InputTips(ByVal keywords As String, ByVal city As String) As JObject
        ' City always filters here, and citylimit is ignored. The real service only restricts tips
        ' to the city when citylimit=true and otherwise just favours matches in it.
        Dim found = Places.Where(Function(p) keywords.Length > 0 AndAlso p.Name.Contains(keywords) AndAlso
            (city = "" OrElse p.Province.StartsWith(city) OrElse (p.City <> "" AndAlso p.City.StartsWith(city)) OrElse
             p.District.StartsWith(city) OrElse p.Citycode = city OrElse p.Adcode = city)).ToList()
        Dim tips As New JArray
        For Each p In found
            tips.Add(New JObject From {{"id", p.Id}, {"name", p.Name}, {"district", V(p.Province & p.City & p.District)}, {"adcode", p.Adcode},
                {"location", If(p.HasLocation, CType(Loc(p.Lng, p.Lat), JToken), New JArray)}, {"address", V(p.Street & p.Number)}, {"typecode", New JArray}})
        Next
        Dim answer As JObject = Ok()
        answer("count") = found.Count.ToString()
        answer("tips") = tips
        Return answer
    End Function

    Private Function NewPlace(ByVal id As String, ByVal name As String, ByVal type As String, ByVal street As String, ByVal number As String, ByVal township As String,
                       ByVal district As String, ByVal adcode As String, ByVal city As String, ByVal citycode As String, ByVal province As String,
                       ByVal lng As Double, ByVal lat As Double) As Place
        Return New Place With {.Id = id, .Name = name, .Type = type, .Street = street, .Number = number, .Township = township, .District = district,
            .Adcode = adcode, .City = city, .Citycode = citycode, .Province = province, .Lng = lng, .Lat = lat}
    End Function

    Private Function NewRoad(ByVal id As String, ByVal name As String, ByVal lng1 As Double, ByVal lat1 As Double, ByVal lng2 As Double, ByVal lat2 As Double) As Road
        Return New Road With {.Id = id, .Name = name, .Lng1 = lng1, .Lat1 = lat1, .Lng2 = lng2, .Lat2 = lat2}
    End Function

    ' An empty field is written as [], as the service does.
    Private Function V(ByVal s As String) As JToken
        If String.IsNullOrEmpty(s) Then Return New JArray
        Return s
    End Function

    Private Function Loc(ByVal lng As Double, ByVal lat As Double) As String
        Return lng.ToString("0.000000", CultureInfo.InvariantCulture) & "," & lat.ToString("0.000000", CultureInfo.InvariantCulture)
    End Function

    Private Function Dist(ByVal m As Double) As String
        Return m.ToString("0.0", CultureInfo.InvariantCulture)
    End Function

    ' Local plane in metres around a latitude: x east, y north.
    Private Function Dx(ByVal lng1 As Double, ByVal lng2 As Double, ByVal lat As Double) As Double
        Return (lng2 - lng1) * 111320.0 * Math.Cos(lat * Math.PI / 180)
    End Function

    Private Function Dy(ByVal lat1 As Double, ByVal lat2 As Double) As Double
        Return (lat2 - lat1) * 110540.0
    End Function

    Private Function Meters(ByVal lng1 As Double, ByVal lat1 As Double, ByVal lng2 As Double, ByVal lat2 As Double) As Double
        Dim x As Double = Dx(lng1, lng2, lat1), y As Double = Dy(lat1, lat2)
        Return Math.Sqrt(x * x + y * y)
    End Function

    ' Direction of the point (lng2, lat2) as seen from (lng1, lat1).
    Private Function Direction(ByVal lng1 As Double, ByVal lat1 As Double, ByVal lng2 As Double, ByVal lat2 As Double) As String
        Dim x As Double = Dx(lng1, lng2, lat1), y As Double = Dy(lat1, lat2)
        If x = 0 AndAlso y = 0 Then Return "北"
        Dim deg As Double = (Math.Atan2(x, y) * 180 / Math.PI + 360) Mod 360
        Return Compass(CInt(Math.Round(deg / 45)) Mod 8)
    End Function

    Private Function NearestOnSegment(ByVal rd As Road, ByVal lng As Double, ByVal lat As Double) As Double()
        Dim bx As Double = Dx(rd.Lng1, rd.Lng2, rd.Lat1), by As Double = Dy(rd.Lat1, rd.Lat2)
        Dim px As Double = Dx(rd.Lng1, lng, rd.Lat1), py As Double = Dy(rd.Lat1, lat)
        Dim t As Double = Math.Max(0, Math.Min(1, (px * bx + py * by) / (bx * bx + by * by)))
        Return {rd.Lng1 + t * (rd.Lng2 - rd.Lng1), rd.Lat1 + t * (rd.Lat2 - rd.Lat1)}
    End Function

    ' Where two road segments cross or touch, or Nothing.
    Private Function Crossing(ByVal a As Road, ByVal b As Road) As Double()
        Dim rx As Double = a.Lng2 - a.Lng1, ry As Double = a.Lat2 - a.Lat1
        Dim sx As Double = b.Lng2 - b.Lng1, sy As Double = b.Lat2 - b.Lat1
        Dim den As Double = rx * sy - ry * sx
        If Math.Abs(den) < 0.000000000001 Then Return Nothing
        Dim qx As Double = b.Lng1 - a.Lng1, qy As Double = b.Lat1 - a.Lat1
        Dim t As Double = (qx * sy - qy * sx) / den
        Dim u As Double = (qx * ry - qy * rx) / den
        If t < 0 OrElse t > 1 OrElse u < 0 OrElse u > 1 Then Return Nothing
        Return {a.Lng1 + t * rx, a.Lat1 + t * ry}
    End Function

End Module
