''' <summary>
''' Holds one table of number pairs for a vehicle type and sensor type, kept both as a text string
''' for database storage and as a list of decimal pairs, with each property setter rebuilding the
''' other form. ToString and FromStr turn the object into and back from a comma-separated record of
''' version, pair string, vehicle type and sensor code. ToF3Content and ToF3 pack the list into a
''' byte frame, and BatchFromTxt builds one object per flag from a text file of sample rows. The
''' pair string writes each entry as "Value*Key" and joins entries with "//".
''' </summary>
Public Class ClassOilOm

    '下面是有关数据库的属性
    Public Property DBOprState As EnumDatabaseOprState
    Public Property Vsn As Integer


    '用于直接保存于数据库
    Private OilOmStrValue As String
    Public Property OilOmStr As String
        Get
            Return OilOmStrValue
        End Get
        Set(ByVal value As String)
            Try
                ' Splitting on a single "/" leaves an empty item between the two slashes of each
                ' "//" joiner, and the length check skips it. For example, "12.5*100//20*200"
                ' gives the pairs (Key 100, Value 12.5) and (Key 200, Value 20). Items without
                ' exactly one "*" are dropped silently.
                Dim items() = value.Split("/")
                Dim omList As New List(Of KeyValuePair(Of Decimal, Decimal))
                For Each item In items
                    If item.Length <> 0 Then
                        Dim vs() = item.Split("*")
                        If vs.Length = 2 Then
                            ' The second number becomes the Key and the first becomes the Value,
                            ' the reverse of the text order. Text that is not numeric fails the
                            ' Decimal conversion here, so neither backing field changes.
                            omList.Add(New KeyValuePair(Of Decimal, Decimal)(vs(1), vs(0)))
                        End If
                    End If
                Next
                '此处不调用set函数
                oilOmListValue = omList
                OilOmStrValue = value
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "SynOilOm1" & ex.Message)
                Throw
            End Try

        End Set
    End Property
    ''' <summary>
    ''' The default is the construction time.
    ''' </summary>
    Private createDateValue As Date = Now
    Public Property createDate As Date
        Get
            Return createDateValue
        End Get
        Set(ByVal value As Date)
            createDateValue = value
        End Set
    End Property

    Public Property sensorType As EnumSensorType
    Public Property VehicleType As String
    Public Sub New()

    End Sub
    Private oilOmListValue As New List(Of KeyValuePair(Of Decimal, Decimal))
    Public Property OilOmList As List(Of KeyValuePair(Of Decimal, Decimal))
        Get
            Return oilOmListValue
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of Decimal, Decimal)))
            ' The setter rebuilds the string in the same "Value*Key" format that the OilOmStr
            ' setter reads, which keeps both forms in step. An empty list gives an empty string.
            oilOmListValue = value

            Dim vs = String.Empty
            For Each og In value

                vs &= "//" & og.Value & "*" & og.Key
            Next
            If vs.StartsWith("//") Then
                ' Only the leading "//" is removed, so three entries give "v1*k1//v2*k2//v3*k3".
                vs = Strings.Right(vs, vs.Length - 2)
            End If
            OilOmStrValue = vs

        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim vsnStr = Vsn

        Dim sensorTypeByte As Byte = sensorType
        ' FromStr splits this record on commas, so it reads back correctly only while no field
        ' contains one.
        Return vsnStr & "," & OilOmStr & "," & VehicleType & "," & sensorTypeByte

    End Function
    Public Function FromStr(ByVal recStr As String) As Boolean
        Try
            Return FromStr(recStr.Split(","))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassOIlOM_FromStr")
        End Try
        Return False
    End Function
    Public Function FromStr(ByVal myRecStr() As String) As Boolean
        Try
            ' Fewer than four fields returns False and leaves every property unchanged. A
            ' conversion failure in a later field leaves the fields assigned before it already
            ' changed.
            If myRecStr.Length < 4 Then Return False
            Vsn = myRecStr(0)
            OilOmStr = myRecStr(1)
            VehicleType = myRecStr(2)
            ' The text is converted to a byte first, then stored as the enum.
            sensorType = CType(myRecStr(3), Byte)
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassOIlOM_FromStr")
        End Try
        Return False
    End Function
    Public Function ToF3Content() As Byte()
        If Me.OilOmList Is Nothing Then Return Nothing
        Dim myLen = Me.OilOmList.Count
        ' A list of fewer than 50 entries gets a 4-byte end marker. Three entries need 2 + 3*8 + 4
        ' = 30 bytes, and 50 entries need 402 bytes with no marker.
        Dim myzero As Byte = IIf(myLen < 50, 4, 0)
        Dim myBuf(1 + 1 + myLen * (4 + 4) + myzero - 1) As Byte
        Dim myIndex = 0


        Dim mySensorType As EnumExternalDeviceIDF3 = EnumExternalDeviceIDF3.载重传感器
        ' Sensor codes 0 to 7 each select a device id. Any other code keeps the default, the same
        ' id as code 1.
        Select Case CType(sensorType, Byte)
            Case 1
                mySensorType = EnumExternalDeviceIDF3.载重传感器
            Case 5
                mySensorType = EnumExternalDeviceIDF3.载重传感器1
            Case 6
                mySensorType = EnumExternalDeviceIDF3.载重传感器2
            Case 7
                mySensorType = EnumExternalDeviceIDF3.载重传感器3
            Case 0
                mySensorType = EnumExternalDeviceIDF3.油耗传感器
            Case 2
                mySensorType = EnumExternalDeviceIDF3.油位传感器
            Case 3
                mySensorType = EnumExternalDeviceIDF3.双油耗传感器
            Case 4
                mySensorType = EnumExternalDeviceIDF3.双油位传感器
        End Select
        myBuf(myIndex) = CType(mySensorType, Byte) : myIndex += 1
        ' The count must fit in one byte. More than 255 entries makes CType throw an
        ' OverflowException.
        myBuf(myIndex) = CType(myLen, Byte) : myIndex += 1
        Dim mB(-1) As Byte
        For Each item In Me.OilOmList
            ' Value is stored in tenths and rounded to a whole number, so 12.34 becomes 123. Key
            ' is converted to a whole number unscaled.
            Dim myInt32 = CType(item.Value * 10, Int32) '乘以10以保留整数
            mB = ConvertInt32ToArray(CType(myInt32, UInt32))
            Array.Copy(mB, 0, myBuf, myIndex, mB.Length) : myIndex += mB.Length

            myInt32 = CType(item.Key, Int32)
            mB = ConvertInt32ToArray(CType(myInt32, UInt32))
            Array.Copy(mB, 0, myBuf, myIndex, mB.Length) : myIndex += mB.Length
        Next
        If myzero = 4 Then
            ' The end marker sits directly after the last pair.
            myBuf(myIndex) = 255 : myBuf(myIndex + 1) = 255 : myBuf(myIndex + 2) = 255 : myBuf(myIndex + 3) = 255
        End If
        Return myBuf

    End Function
    Public Function ToF3() As Byte()
        Dim btContent() = Me.ToF3Content

        ' The array is declared with an upper bound of BLen, so it holds three header bytes plus
        ' the content.
        Dim BLen = 1 + 1 + 1 + btContent.Length - 1
        Dim res1(BLen) As Byte
        Dim index = 0
        ' The frame header repeats the count and sensor id that ToF3Content already wrote at the
        ' start of its content.
        res1(index) = Me.OilOmList.Count : index += 1


        Dim mySensorType As EnumExternalDeviceIDF3 = EnumExternalDeviceIDF3.载重传感器
        Select Case CType(sensorType, Byte)
            Case 1
                mySensorType = EnumExternalDeviceIDF3.载重传感器
            Case 5
                mySensorType = EnumExternalDeviceIDF3.载重传感器1
            Case 6
                mySensorType = EnumExternalDeviceIDF3.载重传感器2
            Case 7
                mySensorType = EnumExternalDeviceIDF3.载重传感器3
            Case 0
                mySensorType = EnumExternalDeviceIDF3.油耗传感器
            Case 2
                mySensorType = EnumExternalDeviceIDF3.油位传感器
            Case 3
                mySensorType = EnumExternalDeviceIDF3.双油耗传感器
            Case 4
                mySensorType = EnumExternalDeviceIDF3.双油位传感器
        End Select

        res1(index) = CType(mySensorType, Byte) : index += 1

        ' The content length must fit in one byte. Thirty-one entries give 254 bytes, but
        ' thirty-two entries give 262, and this conversion then throws.
        res1(index) = CType(btContent.Length, Byte) : index += 1

        Array.Copy(btContent, 0, res1, index, btContent.Length)
        Return res1

    End Function

    ''' <summary>
    ''' Holds one parsed row of the import file for BatchFromTxt.
    ''' </summary>
    Private Class ClassOilSampling

        Private oilFlagValue As String
        Private samplingValue As Double
        Private oilValue As Double
        Public Function FromTxtLine(ByVal vs As String) As Boolean
            Dim vss = vs.Split(",")
            ' Fields after the third are ignored. A non-numeric first or second field throws, and
            ' the row is reported as not parsed.
            If vss.Length < 3 Then Return False
            Try
                Dim myIndex = 0
                Me.sampling = vss(myIndex) : myIndex += 1
                Me.oil = vss(myIndex) : myIndex += 1
                Me.oilFlag = vss(myIndex)

                Return True
            Catch ex As Exception
            End Try
            Return False
        End Function
        Property oilFlag As String
            Get
                Return oilFlagValue
            End Get
            Set(ByVal value As String)
                oilFlagValue = value
            End Set
        End Property
        Property sampling As Double
            Get
                Return samplingValue
            End Get
            Set(ByVal value As Double)
                samplingValue = value
            End Set
        End Property
        Property oil As Double
            Get
                Return oilValue
            End Get
            Set(ByVal value As Double)
                oilValue = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' The method reads every line of sr, treats the first line as a header and skips it, and
    ''' groups the parsed rows by their flag column in file order. Each group becomes a new
    ''' ClassOilOm with the flag as VehicleType. For example, the row "100,12.5,A" becomes the pair
    ''' Key 100, Value 12.5, and ToF3Content later writes it as 125 and 100. Rows that fail to parse
    ''' are appended to unformatStr, each on a new line. Any exception is logged and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function BatchFromTxt(ByVal sr As IO.StreamReader, ByRef unformatStr As String) As List(Of ClassOilOm)
        Try
            Dim dicoilItems = New Dictionary(Of String, List(Of ClassOilSampling))
            Dim vs As String
            Dim myCounter = 0
            While sr.EndOfStream = False
                vs = sr.ReadLine
                If myCounter > 0 Then
                    Dim mySampling = New ClassOilSampling
                    Dim fromTxtR = mySampling.FromTxtLine(vs)
                    If fromTxtR Then
                        If dicoilItems.ContainsKey(mySampling.oilFlag) Then
                            Dim olditemlist = dicoilItems(mySampling.oilFlag)
                            olditemlist.Add(mySampling)
                            dicoilItems(mySampling.oilFlag) = olditemlist
                        Else
                            Dim mylist = New List(Of ClassOilSampling)
                            mylist.Add(mySampling)
                            dicoilItems.Add(mySampling.oilFlag, mylist)
                        End If
                    Else
                        unformatStr &= vbCrLf & vs
                    End If
                End If
                myCounter += 1
            End While
            Dim omlist = New List(Of ClassOilOm)
            For Each su In dicoilItems
                Dim oilom = New ClassOilOm
                oilom.VehicleType = su.Key
                oilom.OilOmStr = ConvertList2Str(su.Value)
                omlist.Add(oilom)
            Next
            Return omlist
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchFromTxt")
        End Try
        Return Nothing
    End Function
    Private Function ConvertList2Str(ByVal sl As List(Of ClassOilSampling)) As String
        Dim oiStr = String.Empty
        For Each item In sl
            ' The text is written oil first, so after parsing the sampling value becomes the Key
            ' and the oil value becomes the Value.
            oiStr &= "//" & item.oil & "*" & item.sampling
        Next
        If oiStr.StartsWith("//") Then oiStr = Strings.Right(oiStr, oiStr.Length - 2)
        Return oiStr
    End Function

End Class
