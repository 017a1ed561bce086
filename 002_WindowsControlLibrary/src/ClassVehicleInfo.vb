' Holds one vehicle's registration, owner and service record and converts it to and from
' comma-separated text. ToString and ToStringUtc write 26 fields in a fixed order, and FromStr and
' FromStrUTC read them back by position, so writer and reader must change together. Two slots are
' themselves star-separated. The owner slot packs owner, insurance flag, model, color and memo,
' and the parsers split it apart again. OwnerPhone1 has no storage of its own: it joins and splits
' seven contact fields. FromInfoPoint copies members of a ClassInfoPoint into these same fields by
' a fixed mapping.
Imports WindowsControlLibrary.GBPlatform

Public Class ClassVehicleInfo
    Implements IDisposable

    Public Property qiTa As String
    Public Property qiTa2 As String
    Public Property tag As String
    ''' <summary>
    ''' Set by the first Dispose call so later calls skip the field reset.
    ''' </summary>
    Private disposedValue As Boolean    ' To detect redundant calls
    ''' <summary>
    ''' Within this class it is only set, to EnumDatabaseOprState.未知, by the constructor.
    ''' </summary>
    Public Property OprState As EnumDatabaseOprState
    Public Property StoreIndex As Integer
    Public Property BelongsTo As Integer                 '所属公司
    Public Property GroupID As Integer                   '集团编号 ipstar平台和 gbstar 平台用之
    Public Property groupName As String                     '集团名称

    Public Property TId As String                        '车辆编号29058801
    Public Property GongSi As String                     '公司名称
    Public Property SimNo As String                      'Sim卡号 
    Public Property VehicleNO As String              '终端表装在某个车辆上的具体名称，即告警下该车辆名称，应用在传感板，或者直供电模式下
    Public Property VehicleType As EnumCarTypeCn
    Public Property CheJiaoHao As String
    Public Property Owner As String                      '车主
    Public Property OwnerAddress As String               '车主住址
    Public Property OwnerMobileTelephone As String       '车主电话
    ''' <summary>
    ''' Has no backing field. The getter joins Sex, Email, Yzbm, FirstUserName, FirstUserPhone,
    ''' SecondUserName and SecondUserPhone with '*', and the setter splits such a string back into
    ''' those seven properties. This is how ToString and FromStr carry all seven in one
    ''' comma-separated slot.
    ''' </summary>
    Public Property OwnerPhone1 As String       '车主固定电话
        Get
            Return Sex & "*" & Email & "*" & Yzbm & "*" & FirstUserName & "*" & FirstUserPhone & "*" & SecondUserName & "*" & SecondUserPhone
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored, which also makes the Nothing assigned by Dispose a no-op here.
            If value Is Nothing Then Return
            ' Text without '*' is dropped silently. Text with a '*' must split into at least seven
            ' parts, e.g. '0*a*b*c*d*e*f', or the index lookups below raise an exception to the
            ' caller.
            If value.Contains("*") Then
                Dim strArrayInfo As String()
                strArrayInfo = value.Split("*"c)
                With Me
                    ' CType from String to EnumSex goes through an integer conversion, so the
                    ' first part must be numeric text such as '0'; GetExtOwnerPhone1 writes the
                    ' sex as a Byte, which matches.
                    .Sex = CType(strArrayInfo(0), EnumSex)
                    .Email = strArrayInfo(1)
                    .Yzbm = strArrayInfo(2)
                    .FirstUserName = strArrayInfo(3)
                    .FirstUserPhone = strArrayInfo(4)
                    .SecondUserName = strArrayInfo(5)
                    .SecondUserPhone = strArrayInfo(6)
                End With
            End If
        End Set
    End Property
    Public Property OwnerId As String    '车主身份证号
    Public Property FaDongJiHao As String         '发动机号
    ''' <summary>
    ''' This initializer is overwritten by the constructor, which sets Now again.
    ''' </summary>
    Public Property RegisterTime As DateTime = Now() '初装日期*
    ''' <summary>
    ''' The constructor replaces this with one year from now.
    ''' </summary>
    Public Property endSerVerTime As DateTime = Now '服务到达时刻
    Public Property SerVerCharge As Decimal       '服务收费*
    Public Property QueryPwd As String            '密码
    Public Property emptyCostOil As Decimal    '空车时1g耗油量
    Public Property halfCostOil As Decimal    '半箱油时1g耗油量
    Public Property fullCostOil As Decimal    '一箱油量
    Public Property VehicleEnableState As Boolean   '可用状态
    Public Property Vsn As Integer  '在镖局数据库的编号
    Public Property BaoXian As Boolean                  '保险是否有效*

    Public Property CarColor As String  '汽车颜色
    Public Property CarModel As String   '汽车型号
    Public Property Sex As EnumSex
    Public Property Email As String
    Public Property Yzbm As String
    Public Property FirstUserName As String
    Public Property FirstUserPhone As String
    Public Property SecondUserName As String
    Public Property SecondUserPhone As String
    Public Property MemoInfo As String '备注信息

    ''' <summary>
    ''' Shallow copy via MemberwiseClone: every backing field, including disposedValue, is copied,
    ''' and reference-typed values are shared with the original rather than duplicated.
    ''' </summary>
    Public Function Clone() As ClassVehicleInfo
        Return CType(MemberwiseClone(), ClassVehicleInfo)
    End Function

    ''' <summary>
    ''' Compares only identifying fields: ids, plate, SIM, company, group, owner name, type and
    ''' vehicle details. Dates, charges, contact data and memo are not compared. VB string
    ''' comparison treats Nothing and empty text as equal. A Nothing argument throws inside the Try
    ''' and yields False.
    ''' </summary>
    Public Function Equal(ByVal v As ClassVehicleInfo) As Boolean
        Try
            With Me
                If .TId <> v.TId Then Return False
                If .VehicleNO <> v.VehicleNO Then Return False
                If .SimNo <> v.SimNo Then Return False
                If .BelongsTo <> v.BelongsTo Then Return False
                If .CarColor <> v.CarColor Then Return False
                If .CarModel <> v.CarModel Then Return False
                If .CheJiaoHao <> v.CheJiaoHao Then Return False
                If .FaDongJiHao <> v.FaDongJiHao Then Return False
                If .GroupID <> v.GroupID Then Return False
                If .Owner <> v.Owner Then Return False
                If .SimNo <> v.SimNo Then Return False
                If .VehicleType <> v.VehicleType Then Return False
                Return True
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes 26 comma-separated fields in the order FromStr reads them. The owner slot comes from
    ''' GetExtOwner and OwnerPhone1 expands through its getter, so both carry '*'-joined sub-fields.
    ''' Dates, decimals and the Boolean use implicit string conversion under the current culture. No
    ''' value may contain a comma: nothing is escaped, so a comma would shift every later position
    ''' when read back.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return .TId & "," & .VehicleNO & "," & .Vsn & "," & .VehicleType & "," & .GongSi & "," & .SimNo _
                  & "," & .CheJiaoHao & "," & .GetExtOwner _
                  & "," & .OwnerAddress & "," & .OwnerMobileTelephone & "," & .OwnerPhone1 & "," & .OwnerId & "," & .FaDongJiHao _
                  & "," & .RegisterTime & "," & .endSerVerTime & "," & .SerVerCharge & "," & .QueryPwd _
                  & "," & .emptyCostOil & "," & .halfCostOil & "," & .fullCostOil & "," & .VehicleEnableState _
                 & "," & GroupID & "," & .groupName _
                 & "," & BelongsTo & "," & qiTa & "," & qiTa2
        End With
    End Function

    ''' <summary>
    ''' Same layout as ToString, except that the two dates are written as ConvertDateToUtc results
    ''' multiplied by 1000 and the enabled flag as ConvertBooleanToByte output; FromStrUTC reads
    ''' this form. On an exception it logs and returns Nothing.
    ''' </summary>
    Public Function ToStringUtc() As String
        Try
            With Me
                Return .TId & "," & .VehicleNO & "," & .Vsn & "," & .VehicleType & "," & .GongSi & "," & .SimNo _
                      & "," & .CheJiaoHao & "," & .GetExtOwner _
                      & "," & .OwnerAddress & "," & .OwnerMobileTelephone & "," & .OwnerPhone1 & "," & .OwnerId & "," & .FaDongJiHao _
                      & "," & ConvertDateToUtc(.RegisterTime) * 1000L & "," & ConvertDateToUtc(.endSerVerTime) * 1000L & "," & .SerVerCharge & "," & .QueryPwd _
                      & "," & .emptyCostOil & "," & .halfCostOil & "," & .fullCostOil & "," & ConvertBooleanToByte(.VehicleEnableState) _
                     & "," & GroupID & "," & .groupName _
                     & "," & .BelongsTo & "," & qiTa & "," & qiTa2
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ToStringUtc")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new instance field by field rather than through Clone. MemoInfo, tag, qiTa, qiTa2,
    ''' OprState and StoreIndex are not copied, so they keep the constructor defaults; the memo
    ''' survives only inside the packed Owner below.
    ''' </summary>
    Public Function GetCombinVehicleInfo() As ClassVehicleInfo
        Try
            Dim myVehicleInfo = New ClassVehicleInfo
            With myVehicleInfo
                .BelongsTo = BelongsTo
                .CheJiaoHao = CheJiaoHao
                .Email = Email
                .emptyCostOil = emptyCostOil
                .endSerVerTime = endSerVerTime
                .FaDongJiHao = FaDongJiHao
                .FirstUserName = FirstUserName
                .FirstUserPhone = FirstUserPhone
                .fullCostOil = fullCostOil
                .GongSi = GongSi
                .GroupID = GroupID
                .groupName = groupName
                .halfCostOil = halfCostOil
                .Owner = Owner
                .OwnerAddress = OwnerAddress
                .OwnerId = OwnerId
                .OwnerMobileTelephone = OwnerMobileTelephone
                ' Reading the getter yields the composed '*' text, and assigning it runs the
                ' setter on the copy, which splits it back into the seven contact fields already
                ' copied above.
                .OwnerPhone1 = OwnerPhone1
                .QueryPwd = QueryPwd
                .RegisterTime = RegisterTime
                .SecondUserName = SecondUserName
                .SecondUserPhone = SecondUserPhone
                .SerVerCharge = SerVerCharge
                .Sex = Sex
                .SimNo = SimNo
                .TId = TId
                .VehicleEnableState = VehicleEnableState
                .VehicleNO = VehicleNO
                .VehicleType = VehicleType
                .Vsn = Vsn
                .Yzbm = Yzbm
                .BaoXian = BaoXian
                .CarColor = CarColor
                .CarModel = CarModel
                ' Overwrites the plain Owner copied earlier with the packed form that FromStr
                ' splits. Example: Owner 'A', BaoXian True, CarModel '3', CarColor '2', MemoInfo
                ' 'm' gives 'A*True*3*2*m'.
                .Owner = Owner & "*" & BaoXian & "*" & CarModel & "*" & CarColor & "*" & MemoInfo
            End With
            Return myVehicleInfo
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCombinVehicleInfo")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the same seven-part '*' string the OwnerPhone1 getter produces, but from arguments,
    ''' with the sex converted to its Byte value so the setter's CType to EnumSex can read it back.
    ''' </summary>
    Public Function GetExtOwnerPhone1(ByVal eSex As EnumSex, ByVal eEmail As String, ByVal eYzbm As String, ByVal eFirstUserName As String _
                                      , ByVal eFirstUserPhone As String, ByVal eSecondUserName As String, ByVal eSecondUserPhone As String) As String
        Dim eSex1 = CType(eSex, Byte)
        Return eSex1 & "*" & eEmail & "*" & eYzbm & "*" & eFirstUserName & "*" & eFirstUserPhone & "*" & eSecondUserName & "*" & eSecondUserPhone


    End Function

    ''' <summary>
    ''' Builds the owner slot from arguments and writes model and color as enum member names via
    ''' Enum.GetName. A value with no defined member gives Nothing, which concatenates as empty
    ''' text. Unlike the parameterless overload, this one applies no fallback to 未知.
    ''' </summary>
    Public Function GetExtOwner(ByVal eOwner As String, ByVal eBaoXian As Boolean, ByVal eCarModel As EnumGBVehicleType, ByVal eCarColor As EnumCarColor, ByVal memoInfo As String) As String
        '    “7*True*99休闲客车*2蓝色”
        '“7*True*4*1蓝色”
        '车牌用两个星号代替
        Dim eModel As String = [Enum].GetName(GetType(EnumGBVehicleType), eCarModel)
        Dim eColor As String = [Enum].GetName(GetType(EnumCarColor), eCarColor)
        Return eOwner & "*" & eBaoXian & "*" & eModel & "*" & eColor & "*" & memoInfo


    End Function

    ''' <summary>
    ''' Builds the owner slot from this instance as Owner*BaoXian*model*color*MemoInfo, the layout
    ''' FromStr splits. Numeric CarModel text is used as it is, while a name is parsed into
    ''' EnumGBVehicleType; empty text, Nothing or an unknown name falls back to
    ''' EnumGBVehicleType.未知.
    ''' </summary>
    Public Function GetExtOwner() As String
        Dim ecolor As String
        Dim emodel As String
        If IsNumeric(CarModel) Then
            Try
                emodel = CarModel
            Catch ex As Exception
                emodel = EnumGBVehicleType.未知
            End Try

        Else
            ' IsNumeric is False for Nothing, so Nothing and empty model text both land here and
            ' become 未知.
            If CarModel Is Nothing Then
                emodel = EnumGBVehicleType.未知
            ElseIf CarModel.Length = 0 Then
                emodel = EnumGBVehicleType.未知
            Else
                Try
                    ' Enum.Parse is case-sensitive and throws for text that is not a member name,
                    ' which the Catch turns into 未知.
                    emodel = [Enum].Parse(GetType(EnumGBVehicleType), CarModel)
                Catch ex As Exception
                    emodel = EnumGBVehicleType.未知
                End Try

            End If


        End If
        ' Color is handled the other way round from model: numeric text is parsed into
        ' EnumCarColor, and any other text, including Nothing, passes through unchanged.
        If IsNumeric(CarColor) Then
            Try
                ' Enum.Parse accepts numeric text even when no member has that value; text it
                ' cannot convert, such as a decimal, reaches the Catch.
                ecolor = [Enum].Parse(GetType(EnumCarColor), CarColor)
            Catch ex As Exception
                ecolor = EnumCarColor.未知
            End Try

        Else
            ecolor = CarColor
        End If

        ' BaoXian concatenates as True or False, which FromStr turns back into a Boolean with
        ' CType.
        Return Owner & "*" & BaoXian & "*" & emodel & "*" & ecolor & "*" & MemoInfo
    End Function

    ''' <summary>
    ''' Splits a ToString line on commas and parses from element 0. A Nothing argument raises an
    ''' exception here, since the split happens outside the overload's Try.
    ''' </summary>
    Public Function FromStr(ByVal str As String) As Boolean
        Return FromStr(str.Split(","c), 0)
    End Function

    ''' <summary>
    ''' Reads fields by position from startIndex, so the array may carry other data before the
    ''' record. With no more than 18 + startIndex elements nothing is assigned, yet True is still
    ''' returned. Any conversion or index failure is logged and gives False, and fields assigned
    ''' before the failure keep their new values.
    ''' </summary>
    Public Function FromStr(ByVal mystr() As String, ByVal startIndex As Integer) As Boolean
        Try


            ' With startIndex 0, a 26-element line from ToString passes this check and all five
            ' optional trailing fields are read.
            If mystr.Length > 18 + startIndex Then
                Dim mystrIndex = startIndex

                With Me
                    .TId = Trim(mystr(mystrIndex))                              '1车辆编号
                    mystrIndex = mystrIndex + 1
                    .VehicleNO = Trim(mystr(mystrIndex))
                    mystrIndex = mystrIndex + 1
                    .Vsn = mystr(mystrIndex)                             '2
                    mystrIndex = mystrIndex + 1
                    .VehicleType = CType(mystr(mystrIndex), EnumCarTypeCn) '3   车辆类型是枚举，int串化成字符量传入可成功的强制转化
                    mystrIndex = mystrIndex + 1
                    .GongSi = mystr(mystrIndex)                                 '4
                    mystrIndex = mystrIndex + 1
                    .SimNo = Trim(mystr(mystrIndex))
                    mystrIndex = mystrIndex + 1
                    .CheJiaoHao = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1
                    ' The owner slot may carry the '*'-packed form from GetExtOwner; plain text
                    ' without '*' is kept whole and leaves BaoXian, CarModel, CarColor and
                    ' MemoInfo untouched.
                    .Owner = mystr(mystrIndex)                              '车主名称 
                    If .Owner IsNot Nothing Then
                        If .Owner.Contains("*") Then
                            Dim strArrayInfo As String()
                            strArrayInfo = .Owner.Split("*"c)
                            .Owner = strArrayInfo(0)
                            Try
                                ' Unparseable insurance text, including an empty part as in 'A*',
                                ' becomes False instead of failing the whole record.
                                .BaoXian = CType(strArrayInfo(1), Boolean)
                            Catch ex As Exception
                                .BaoXian = False
                            End Try
                            ' Model and color are taken only as a pair when at least four parts
                            ' exist, and MemoInfo needs a fifth. Example: 'A*True*3*2' sets model
                            ' '3' and color '2' and leaves MemoInfo as it was.
                            If strArrayInfo.Length > 3 Then

                                .CarModel = strArrayInfo(2)
                                .CarColor = strArrayInfo(3)
                            End If
                            If strArrayInfo.Length > 4 Then
                                .MemoInfo = strArrayInfo(4)

                            End If

                        End If

                    End If

                    mystrIndex = mystrIndex + 1
                    .OwnerAddress = mystr(mystrIndex) '6
                    mystrIndex = mystrIndex + 1

                    .OwnerMobileTelephone = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1

                    ' Assigning to OwnerPhone1 runs its setter, which splits a '*' string into
                    ' Sex, Email, Yzbm and the user contact fields; text without '*' is dropped.
                    .OwnerPhone1 = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1

                    .OwnerId = mystr(mystrIndex)                           '7
                    mystrIndex = mystrIndex + 1

                    .FaDongJiHao = mystr(mystrIndex)            '8
                    mystrIndex = mystrIndex + 1

                    ' Implicit String-to-Date conversion uses the current culture, so it matches
                    ' ToString's output only when both run under the same culture.
                    .RegisterTime = mystr(mystrIndex)           '9
                    mystrIndex = mystrIndex + 1

                    .endSerVerTime = mystr(mystrIndex)          '10
                    mystrIndex = mystrIndex + 1

                    .SerVerCharge = mystr(mystrIndex)           '11
                    mystrIndex = mystrIndex + 1

                    .QueryPwd = Trim(mystr(mystrIndex))          '12
                    mystrIndex = mystrIndex + 1

                    .emptyCostOil = mystr(mystrIndex)    '13
                    mystrIndex = mystrIndex + 1

                    .halfCostOil = mystr(mystrIndex)            '14
                    mystrIndex = mystrIndex + 1
                    ' A blank full-tank value becomes 1 rather than the constructor's 0.
                    If Trim(mystr(mystrIndex)).Length = 0 Then
                        .fullCostOil = 1
                    Else
                        .fullCostOil = mystr(mystrIndex)  '15
                    End If

                    mystrIndex = mystrIndex + 1

                    ' CType to Boolean accepts True/False text and numeric text, where any
                    ' non-zero number is True.
                    .VehicleEnableState = CType(mystr(mystrIndex), Boolean)  '16
                    mystrIndex = mystrIndex + 1


                    ' Each trailing field is read only if the array reaches its position. Shorter
                    ' lines keep the existing values, such as the constructor's -1 for GroupID and
                    ' BelongsTo.
                    If mystr.Length > mystrIndex Then
                        .GroupID = CType(mystr(mystrIndex), Integer)
                    End If
                    mystrIndex = mystrIndex + 1

                    If mystr.Length > mystrIndex Then
                        .groupName = mystr(mystrIndex)
                    End If
                    mystrIndex = mystrIndex + 1

                    If mystr.Length > mystrIndex Then
                        .BelongsTo = CType(mystr(mystrIndex), Integer)
                    End If
                    mystrIndex = mystrIndex + 1

                    If mystr.Length > mystrIndex Then
                        .qiTa = mystr(mystrIndex)
                    End If
                    mystrIndex = mystrIndex + 1


                    If mystr.Length > mystrIndex Then
                        .qiTa2 = mystr(mystrIndex)
                    End If
                    mystrIndex = mystrIndex + 1

                End With
            End If

            ' Reached both after a full parse and when the length check skipped parsing.
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfo")
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Positional reader for the ToStringUtc layout, with the same length, owner-splitting and
    ''' error rules as FromStr. The two dates are read as Long values and passed to GetDateFromUtc.
    ''' Reading stops after BelongsTo, so qiTa and qiTa2 keep their current values.
    ''' </summary>
    Public Function FromStrUTC(ByVal mystr() As String, ByVal startIndex As Integer) As Boolean
        Try


            If mystr.Length > 18 + startIndex Then
                Dim mystrIndex = startIndex

                With Me
                    .TId = Trim(mystr(mystrIndex))                              '1车辆编号
                    mystrIndex = mystrIndex + 1
                    .VehicleNO = Trim(mystr(mystrIndex))
                    mystrIndex = mystrIndex + 1
                    .Vsn = mystr(mystrIndex)                             '2
                    mystrIndex = mystrIndex + 1
                    .VehicleType = CType(mystr(mystrIndex), EnumCarTypeCn) '3   车辆类型是枚举，int串化成字符量传入可成功的强制转化
                    mystrIndex = mystrIndex + 1
                    .GongSi = mystr(mystrIndex)                                 '4
                    mystrIndex = mystrIndex + 1
                    .SimNo = Trim(mystr(mystrIndex))
                    mystrIndex = mystrIndex + 1
                    .CheJiaoHao = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1
                    .Owner = mystr(mystrIndex)                              '车主名称 
                    If .Owner IsNot Nothing Then
                        If .Owner.Contains("*") Then
                            Dim strArrayInfo As String()
                            strArrayInfo = .Owner.Split("*"c)
                            .Owner = strArrayInfo(0)
                            Try
                                .BaoXian = CType(strArrayInfo(1), Boolean)
                            Catch ex As Exception
                                .BaoXian = False
                            End Try
                            If strArrayInfo.Length > 3 Then

                                .CarModel = strArrayInfo(2)
                                .CarColor = strArrayInfo(3)
                            End If
                            If strArrayInfo.Length > 4 Then
                                .MemoInfo = strArrayInfo(4)

                            End If

                        End If

                    End If

                    mystrIndex = mystrIndex + 1
                    .OwnerAddress = mystr(mystrIndex) '6
                    mystrIndex = mystrIndex + 1

                    .OwnerMobileTelephone = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1

                    .OwnerPhone1 = mystr(mystrIndex)
                    mystrIndex = mystrIndex + 1

                    .OwnerId = mystr(mystrIndex)                           '7
                    mystrIndex = mystrIndex + 1

                    .FaDongJiHao = mystr(mystrIndex)            '8
                    mystrIndex = mystrIndex + 1

                    ' CLng throws on blank or non-integer text, which fails the whole record
                    ' through the Catch.
                    .RegisterTime = GetDateFromUtc(CLng(mystr(mystrIndex)))           '9
                    mystrIndex = mystrIndex + 1

                    .endSerVerTime = GetDateFromUtc(CLng(mystr(mystrIndex)))          '10
                    mystrIndex = mystrIndex + 1

                    .SerVerCharge = mystr(mystrIndex)           '11
                    mystrIndex = mystrIndex + 1

                    .QueryPwd = Trim(mystr(mystrIndex))          '12
                    mystrIndex = mystrIndex + 1

                    .emptyCostOil = mystr(mystrIndex)    '13
                    mystrIndex = mystrIndex + 1

                    .halfCostOil = mystr(mystrIndex)            '14
                    mystrIndex = mystrIndex + 1
                    If Trim(mystr(mystrIndex)).Length = 0 Then
                        .fullCostOil = 1
                    Else
                        .fullCostOil = mystr(mystrIndex)  '15
                    End If

                    mystrIndex = mystrIndex + 1

                    ' CType to Boolean also accepts numeric text, non-zero being True, so a
                    ' numeric enabled flag reads back as well as True/False.
                    .VehicleEnableState = CType(mystr(mystrIndex), Boolean)  '16
                    mystrIndex = mystrIndex + 1


                    If mystr.Length > mystrIndex Then
                        .GroupID = CType(mystr(mystrIndex), Integer)
                    End If
                    mystrIndex = mystrIndex + 1

                    If mystr.Length > mystrIndex Then
                        .groupName = mystr(mystrIndex)
                    End If
                    mystrIndex = mystrIndex + 1

                    If mystr.Length > mystrIndex Then
                        .BelongsTo = CType(mystr(mystrIndex), Integer)
                    End If
                    mystrIndex = mystrIndex + 1
                End With
            End If

            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetVehicleInfo")
        End Try
        Return False

    End Function


    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs the reset only once. Assigning Nothing gives each property its type's default:
        ' numbers become 0, dates DateTime.MinValue, Booleans False and enums value 0. BaoXian,
        ' CarColor, CarModel, MemoInfo, tag, qiTa, qiTa2, OprState and StoreIndex are not reset.
        If Not Me.disposedValue Then
            If disposing Then
                With Me
                    .BelongsTo = Nothing
                    .CheJiaoHao = Nothing
                    .Email = Nothing
                    .emptyCostOil = Nothing
                    .endSerVerTime = Nothing
                    .FaDongJiHao = Nothing
                    .FirstUserName = Nothing
                    .FirstUserPhone = Nothing
                    .fullCostOil = Nothing
                    .GongSi = Nothing
                    .GroupID = Nothing
                    .groupName = Nothing
                    .halfCostOil = Nothing
                    .Owner = Nothing
                    .OwnerAddress = Nothing
                    .OwnerId = Nothing
                    .OwnerMobileTelephone = Nothing
                    ' Goes through the OwnerPhone1 setter, which returns at once for Nothing; the
                    ' seven fields it stands for are cleared by their own lines.
                    .OwnerPhone1 = Nothing
                    .QueryPwd = Nothing
                    .RegisterTime = Nothing
                    .SecondUserName = Nothing
                    .SecondUserPhone = Nothing
                    .SerVerCharge = Nothing
                    .Sex = Nothing
                    .SimNo = Nothing
                    .TId = Nothing
                    .VehicleEnableState = Nothing
                    .VehicleNO = Nothing
                    .VehicleType = Nothing
                    .Vsn = Nothing
                    .Yzbm = Nothing
                End With
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Sets every text field to an empty string rather than Nothing and the ids BelongsTo, GroupID,
    ''' Vsn and StoreIndex to -1. FromStr leaves GroupID and BelongsTo at -1 when a line omits them.
    ''' </summary>
    Public Sub New()
        With Me
            .BaoXian = False
            .BelongsTo = -1
            .CarColor = ""
            .CarModel = ""
            .CheJiaoHao = ""
            .Email = ""
            ' Service end defaults to one year after construction, overriding the property
            ' initializer.
            .endSerVerTime = DateAdd(DateInterval.Year, 1, Now())
            .FaDongJiHao = ""
            .FirstUserName = ""
            .FirstUserPhone = ""
            .fullCostOil = 0
            .halfCostOil = 0
            .emptyCostOil = 0
            .GongSi = ""
            .GroupID = -1
            .groupName = ""
            .MemoInfo = ""
            .OprState = EnumDatabaseOprState.未知
            .Owner = ""
            .OwnerAddress = ""
            .OwnerId = ""
            .OwnerMobileTelephone = ""
            .OwnerPhone1 = ""
            .QueryPwd = ""
            .RegisterTime = Now()
            .SecondUserName = ""
            .SecondUserPhone = ""
            .SerVerCharge = 0
            .Sex = EnumSex.男
            .SimNo = ""
            .StoreIndex = -1
            .TId = ""
            .VehicleEnableState = False
            .VehicleNO = ""
            .VehicleType = EnumCarTypeCn.通用车
            .Vsn = -1
            .Yzbm = ""
            .tag = ""
            .qiTa = ""
            .qiTa2 = ""
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Copies ClassInfoPoint members into this record by a fixed mapping that does not follow the
    ''' field names. For example, the address goes to OwnerAddress and Lat and Lng go as text to
    ''' FirstUserPhone and SecondUserName, so code reading such an instance must use this mapping.
    ''' Unmapped fields keep their values, and exceptions are logged and give False.
    ''' </summary>
    Public Function FromInfoPoint(ByVal ip As ClassInfoPoint) As Boolean
        Try
            With Me
                .OwnerAddress = ip.addr
                .FaDongJiHao = ip.alertPhone
                .emptyCostOil = ip.baoJingShen
                .fullCostOil = ip.chuanGanQiShen
                .Owner = ip.collectMan
                .GongSi = ip.contactCompany
                .OwnerId = ip.contactMan
                .RegisterTime = ip.CreateDate

                .qiTa = ip.guanWangNo
                .Yzbm = ip.jingGaiXingHao
                .CheJiaoHao = CStr(ip.jingKouDiMianGaoCheng)
                .OwnerMobileTelephone = CStr(ip.jingKouGuanDiGaoCheng)
                .Email = ip.jingLeiBie
                .FirstUserName = CStr(ip.jingShen)
                .FirstUserPhone = CStr(ip.Lat)
                .SecondUserName = CStr(ip.Lng)

                .MemoInfo = MemoInfo
                .SecondUserPhone = ip.phone
                .VehicleNO = ip.jingBianHao
                .qiTa2 = ip.nextJings
                .tag = ip.extInfo


            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfoPoint_ ToVehicle")
        End Try
        Return False
    End Function

End Class
