''' <summary>
''' Holds one point record (text attributes, Decimal depths and elevations, coordinates, a serial
''' number and two dates) and converts it to and from several forms. ToString writes all 24
''' properties as one comma-separated line, and FromStr reads them back in the same order from a
''' split array, so the two must change together. ToStr builds labeled, multi-line display text
''' around a level value the caller passes in. FromVehicle and ToVehicle map each property onto a
''' ClassVehicleInfo member and back. ToString and the nextJings setter swap commas for full-width
''' ones so the joined line stays splittable.
''' </summary>
Public Class ClassInfoPoint
    ''' <summary>
    ''' Every String property starts as "" rather than Nothing because ToString and ToStr call
    ''' Replace on several of them, and the nextJings setter calls Replace on its argument; Sn, Lat
    ''' and Lng stay at 0, and both dates start at the current time.
    ''' </summary>
    Public Sub New()
        With Me
            .addr = ""
            .collectDate = Now
            .collectMan = ""
            .contactCompany = ""
            .contactMan = ""
            .CreateDate = Now
            .jingBianHao = ""
            .jingGaiXingHao = ""
            .jingLeiBie = ""
            .memoInfo = ""
            .phone = ""
            .TerminalID = ""
            ' Goes through the collectDateStr setter, so collectDate is overwritten by Now after a
            ' round trip through its text form, keeping only what that text holds.
            .collectDateStr = Now
            .alertPhone = ""
            .baoJingShen = 0
            .chuanGanQiShen = 0
            .guanWangNo = ""
            .jingKouDiMianGaoCheng = 0
            .jingKouGuanDiGaoCheng = 0
            .jingShen = 0
            .nextJings = ""
            .extInfo = ""
        End With
    End Sub
    ''' <summary>
    ''' MemberwiseClone copies each field, and every field is a String, Decimal, Date, Double or
    ''' Integer, so the copy shares no mutable state with the original.
    ''' </summary>
    Public Function Clone() As ClassInfoPoint
        Return CType(Me.MemberwiseClone(), ClassInfoPoint)
    End Function
    Public Property nextJings As String
        Get
            Return m_nextJings
        End Get
        Set(value As String)
            ' Commas become the full-width comma so the neighbour list cannot add fields to the
            ' comma-joined line from ToString; semicolons are left as they are, and a Nothing
            ' value makes Replace throw.
            m_nextJings = value.Replace(",", "，")
        End Set
    End Property
    Private m_nextJings As String
    Public Property extInfo As String
        Get
            Return m_extInfo
        End Get
        Set(value As String)
            m_extInfo = value
        End Set
    End Property
    Private m_extInfo As String
    Public Property jingBianHao As String
        Get
            Return m_jingBianHao
        End Get
        Set(value As String)
            m_jingBianHao = value
        End Set
    End Property
    Private m_jingBianHao As String
    Public Property jingLeiBie As String
        Get
            Return m_jingLeiBie
        End Get
        Set(value As String)
            m_jingLeiBie = value
        End Set
    End Property
    Private m_jingLeiBie As String
    Public Property jingGaiXingHao As String
        Get
            Return m_jingGaiXingHao
        End Get
        Set(value As String)
            m_jingGaiXingHao = value
        End Set
    End Property
    Private m_jingGaiXingHao As String
    Public Property addr As String
        Get
            Return m_addr
        End Get
        Set(value As String)
            m_addr = value
        End Set
    End Property
    Private m_addr As String
    Public Property guanWangNo As String
        Get
            Return m_guanWangNo
        End Get
        Set(value As String)
            m_guanWangNo = value
        End Set
    End Property
    Private m_guanWangNo As String
    Public Property jingShen As Decimal
        Get
            Return m_jingShen
        End Get
        Set(value As Decimal)
            m_jingShen = value
        End Set
    End Property
    Private m_jingShen As Decimal
    Public Property baoJingShen As Decimal
        Get
            Return m_baoJingShen
        End Get
        Set(value As Decimal)
            m_baoJingShen = value
        End Set
    End Property
    Private m_baoJingShen As Decimal
    Public Property jingKouDiMianGaoCheng As Decimal
        Get
            Return m_jingKouDiMianGaoCheng
        End Get
        Set(value As Decimal)
            m_jingKouDiMianGaoCheng = value
        End Set
    End Property
    Private m_jingKouDiMianGaoCheng As Decimal
    Public Property jingKouGuanDiGaoCheng As Decimal
        Get
            Return m_jingKouGuanDiGaoCheng
        End Get
        Set(value As Decimal)
            m_jingKouGuanDiGaoCheng = value
        End Set
    End Property
    Private m_jingKouGuanDiGaoCheng As Decimal
    Public Property chuanGanQiShen As Decimal
        Get
            Return m_chuanGanQiShen
        End Get
        Set(value As Decimal)
            m_chuanGanQiShen = value
        End Set
    End Property
    Private m_chuanGanQiShen As Decimal
    Public Property contactCompany As String
        Get
            Return m_contactCompany
        End Get
        Set(value As String)
            m_contactCompany = value
        End Set
    End Property
    Private m_contactCompany As String
    Public Property contactMan As String
        Get
            Return m_contactMan
        End Get
        Set(value As String)
            m_contactMan = value
        End Set
    End Property
    Private m_contactMan As String
    Public Property alertPhone As String
        Get
            Return m_alertPhone
        End Get
        Set(value As String)
            m_alertPhone = value
        End Set
    End Property
    Private m_alertPhone As String
    Public Property phone As String
        Get
            Return m_phone
        End Get
        Set(value As String)
            m_phone = value
        End Set
    End Property
    Private m_phone As String
    Public Property collectMan As String
        Get
            Return m_collectMan
        End Get
        Set(value As String)
            m_collectMan = value
        End Set
    End Property
    Private m_collectMan As String
    Public Property collectDate As Date
        Get
            Return m_collectDate
        End Get
        Set(value As Date)
            m_collectDate = value
        End Set
    End Property
    Private m_collectDate As Date
    ''' <summary>
    ''' Has no backing field of its own and reads and writes collectDate; the setter turns the date
    ''' into text with CStr and parses it back into collectDate with TryParse, so what is stored is
    ''' only what the current culture's date text keeps.
    ''' </summary>
    Public Property collectDateStr As Date
        Get
            Return collectDate
        End Get
        Set(value As Date)
            Dim str As String = CStr(value)
            Date.TryParse(str, collectDate)
        End Set
    End Property
    Public Property memoInfo As String
        Get
            Return m_memoInfo
        End Get
        Set(value As String)
            m_memoInfo = value
        End Set
    End Property
    Private m_memoInfo As String
    Public Property CreateDate As Date
        Get
            Return m_CreateDate
        End Get
        Set(value As Date)
            m_CreateDate = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing for a Date is its default minimum value; the constructor replaces it with Now.
    ''' </summary>
    Private m_CreateDate As Date = Nothing

    Public Property Sn As Integer
        Get
            Return m_Sn
        End Get
        Set(value As Integer)
            m_Sn = value
        End Set
    End Property
    Private m_Sn As Integer
    Public Property TerminalID As String
        Get
            Return m_TerminalID
        End Get
        Set(value As String)
            m_TerminalID = value
        End Set
    End Property
    Private m_TerminalID As String
    Public Property Lat As Double
        Get
            Return m_Lat
        End Get
        Set(value As Double)
            m_Lat = value
        End Set
    End Property
    Private m_Lat As Double
    Public Property Lng As Double
        Get
            Return m_Lng
        End Get
        Set(value As Double)
            m_Lng = value
        End Set
    End Property
    Private m_Lng As Double
    ''' <summary>
    ''' Builds display text of twelve labeled values, with line breaks appended to the 2nd, 5th,
    ''' 6th, 8th and 10th arguments, splitting the result into six lines. The altitude is formatted
    ''' with two decimals, so 12.5 becomes "12.50". addr, contactCompany and contactMan get
    ''' full-width commas and semicolons.
    ''' </summary>
    Public Overloads Function ToStr(ByVal altitude As Decimal) As String
        Return String.Format("终端号：{0},当前水位(cm)：{1}地井号：{2},地井类别：{3},井盖型号：{4}位置描述：{5}管网编号：{6},负责单位：{7}联系人：{8},联系电话：{9}报警电话：{10},下一井号：{11}",
                 TerminalID, altitude.ToString("f2") & vbCrLf, jingBianHao, jingLeiBie,
                 jingGaiXingHao & vbCrLf, addr.Replace(",", "，").Replace(";", "；") & vbCrLf, guanWangNo,
                 contactCompany.Replace(",", "，").Replace(";", "；") & vbCrLf, contactMan.Replace(",", "，").Replace(";", "；"), phone & vbCrLf, alertPhone, nextJings)
    End Function
    ''' <summary>
    ''' Serializes all 24 properties in the order FromStr reads them. The free-text fields addr,
    ''' contactCompany, contactMan, collectMan and memoInfo get full-width commas and semicolons so
    ''' they cannot split the line on either character, and nextJings already had its commas
    ''' converted by its setter. Dates and numbers use the current culture's default text, which
    ''' FromStr parses back with CDate, CDbl, CInt and CDec.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19},{20},{21},{22},{23}",
            TerminalID, Lng, Lat, Sn, CreateDate, jingBianHao, jingLeiBie, jingGaiXingHao, addr.Replace(",", "，").Replace(";", "；"), guanWangNo, jingShen,
            baoJingShen, jingKouDiMianGaoCheng, jingKouGuanDiGaoCheng, chuanGanQiShen, contactCompany.Replace(",", "，").Replace(";", "；"), contactMan.Replace(",", "，").Replace(";", "；"), phone, collectMan.Replace(",", "，").Replace(";", "；"), collectDate,
            memoInfo.Replace(",", "，").Replace(";", "；"), alertPhone, nextJings, extInfo)
    End Function
    ''' <summary>
    ''' Reads a record split into fields in ToString's order and needs at least 21 of them. Fields
    ''' 22 to 24 fill alertPhone, nextJings and extInfo only when present, so a 22-element array
    ''' sets alertPhone and leaves the other two unchanged. A field that CDbl, CInt, CDec or CDate
    ''' cannot convert throws out of this method with the earlier properties already assigned; True
    ''' means every conversion succeeded.
    ''' </summary>
    Public Function FromStr(ByVal recStr() As String) As Boolean
        Dim index As Integer = 0
        ' An array with fewer than 21 fields returns False before any property is touched.
        If recStr.Length < 21 Then Return False
        With Me
            .TerminalID = recStr(index) : index += 1
            .Lng = CDbl(recStr(index)) : index += 1
            .Lat = CDbl(recStr(index)) : index += 1
            .Sn = CInt(recStr(index)) : index += 1
            .CreateDate = CDate(recStr(index)) : index += 1
            .jingBianHao = recStr(index) : index += 1
            .jingLeiBie = recStr(index) : index += 1
            .jingGaiXingHao = recStr(index) : index += 1
            .addr = recStr(index) : index += 1
            .guanWangNo = recStr(index) : index += 1
            .jingShen = CDec(recStr(index)) : index += 1
            .baoJingShen = CDec(recStr(index)) : index += 1
            .jingKouDiMianGaoCheng = CDec(recStr(index)) : index += 1
            .jingKouGuanDiGaoCheng = CDec(recStr(index)) : index += 1
            .chuanGanQiShen = CDec(recStr(index)) : index += 1
            .contactCompany = recStr(index) : index += 1
            .contactMan = recStr(index) : index += 1
            .phone = recStr(index) : index += 1
            .collectMan = recStr(index) : index += 1
            .collectDate = CDate(recStr(index)) : index += 1
            .memoInfo = recStr(index) : index += 1
            ' In a single-line If, the statement after the colon also belongs to the If, so index
            ' advances only when a field was read.
            If recStr.Length > index Then .alertPhone = recStr(index) : index += 1
            If recStr.Length > index Then .nextJings = recStr(index) : index += 1
            If recStr.Length > index Then .extInfo = recStr(index)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Copies each property from a ClassVehicleInfo member; the numeric ones come from string
    ''' members through ConvertStringToDouble, the reverse of the CStr calls in ToVehicle. Both
    ''' collectDate and CreateDate take RegisterTime. An exception is logged and returns False, and
    ''' any properties assigned before it keep their new values.
    ''' </summary>
    Function FromVehicle(ByVal vi As ClassVehicleInfo) As Boolean
        Try
            With Me
                .addr = vi.OwnerAddress
                .alertPhone = vi.FaDongJiHao
                .baoJingShen = vi.emptyCostOil
                .chuanGanQiShen = vi.fullCostOil
                .collectDate = vi.RegisterTime
                .collectMan = vi.Owner
                .contactCompany = vi.GongSi
                .contactMan = vi.OwnerId
                .CreateDate = vi.RegisterTime
                .guanWangNo = vi.qiTa
                .jingBianHao = vi.VehicleNO
                .jingGaiXingHao = vi.Yzbm
                .jingKouDiMianGaoCheng = CType(ConvertStringToDouble(vi.CheJiaoHao), Decimal)
                .jingKouGuanDiGaoCheng = CType(ConvertStringToDouble(vi.OwnerMobileTelephone), Decimal)
                .jingLeiBie = vi.Email
                .jingShen = CType(ConvertStringToDouble(vi.FirstUserName), Decimal)
                .Lat = ConvertStringToDouble(vi.FirstUserPhone)
                .Lng = ConvertStringToDouble(vi.SecondUserName)
                .memoInfo = vi.MemoInfo
                .phone = vi.SecondUserPhone
                .Sn = vi.Vsn
                .TerminalID = vi.TId
                .nextJings = vi.qiTa2
                .extInfo = vi.tag
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfoPoint_ FromVehicle")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a new ClassVehicleInfo using the same member pairing that FromVehicle reads, turning
    ''' Decimal and Double values into strings with CStr. collectDate is not written, so a ToVehicle
    ''' then FromVehicle round trip sets collectDate equal to CreateDate. Returns Nothing after
    ''' logging if any assignment throws.
    ''' </summary>
    Function ToVehicle() As ClassVehicleInfo
        Try
            Dim vi As New ClassVehicleInfo
            With vi
                .OwnerAddress = addr
                .FaDongJiHao = alertPhone
                .emptyCostOil = baoJingShen
                .fullCostOil = chuanGanQiShen
                .Owner = collectMan
                .GongSi = contactCompany
                .OwnerId = contactMan
                .RegisterTime = CreateDate
                .qiTa = guanWangNo
                .Yzbm = jingGaiXingHao
                .CheJiaoHao = CStr(jingKouDiMianGaoCheng)
                .OwnerMobileTelephone = CStr(jingKouGuanDiGaoCheng)
                .Email = jingLeiBie
                .FirstUserName = CStr(jingShen)
                .FirstUserPhone = CStr(Lat)
                .SecondUserName = CStr(Lng)
                .MemoInfo = memoInfo
                .SecondUserPhone = phone
                .Vsn = Sn
                .TId = TerminalID
                .VehicleNO = jingBianHao
                .qiTa2 = nextJings
                .tag = extInfo
            End With
            Return vi
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfoPoint_ ToVehicle")
            Return Nothing
        End Try
    End Function

End Class
