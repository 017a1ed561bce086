' Holds one taxi company's settings and converts them to and from a comma-separated line. ToString
' writes 15 fields in a fixed order, and FromStr reads them back in the same order. Dates pass
' through ConvertDateToUtcMs and GetDateFromUtcMs as numbers, and booleans pass as bytes. The
' DateStr properties give a string view of the four dates and fall back to the current time when
' the text cannot be parsed. Call mode, pay mode, the payment links and the two load flags are not
' part of the line, so FromStr leaves them unchanged.
Namespace Voice
Public Class ClassTaxiCompanyInfo
    Public Property isEnableLoadOffAccept As Boolean
    Public Property isLoadOnReverse As Boolean
    Public Property companyName As String
    Public Property shortName As String
    Public Property companyID As String
    Public Property servicePhone As String
    Public Property servicePhone2 As String
    Public Property addr As String
    Public Property contactMan As String
    Public Property contactManPhone As String
    Public Property fei As Double
    Public Property isSendSms As Boolean
    Public Property beginDate As DateTime = Now
    Public Property endDate As DateTime = Now
    Public Property createDate As DateTime = Now
    Public Property updateDate As DateTime = Now
    ''' <summary>
    ''' The getter relies on implicit Date-to-String conversion. In the setter, TryParse writes
    ''' straight into beginDate, and CDate then parses the same text again. For input such as "abc",
    ''' TryParse fails and beginDate becomes Now.
    ''' </summary>
    Public Property beginDateStr As String
        Get
            Return beginDate
        End Get
        Set(ByVal value As String)
            If DateTime.TryParse(value, beginDate) Then
                beginDate = CDate(value)
            Else
                beginDate = Now
            End If

        End Set
    End Property
    ''' <summary>
    ''' Applies the same parse-or-Now rule as beginDateStr, but to endDate.
    ''' </summary>
    Public Property endDateStr As String
        Get
            Return endDate
        End Get
        Set(ByVal value As String)
            If DateTime.TryParse(value, endDate) Then
                endDate = CDate(value)
            Else
                endDate = Now
            End If
        End Set
    End Property
    ''' <summary>
    ''' Applies the same parse-or-Now rule to createDate.
    ''' </summary>
    Public Property createDateStr As String
        Get
            Return createDate
        End Get
        Set(ByVal value As String)
            If DateTime.TryParse(value, createDate) Then
                createDate = CDate(value)
            Else
                createDate = Now

            End If
        End Set
    End Property
    ''' <summary>
    ''' Applies the same parse-or-Now rule to updateDate.
    ''' </summary>
    Public Property updateDateStr As String
        Get
            Return updateDate
        End Get
        Set(ByVal value As String)
            If DateTime.TryParse(value, updateDate) Then
                updateDate = CDate(value)
            Else
                updateDate = Now
            End If
        End Set
    End Property
    Public Property isEnable As Boolean
    Public Property taxiCallMode As EnumTaxiCompanyCallMode
    ''' <summary>
    ''' 出租车交易的支付模式
    ''' </summary>
    Public Property payMode As EnumTaxiPayMode
    ''' <summary>
    ''' 微信支付链接的url
    ''' </summary>
    Public Property microMsgLink As String
    ''' <summary>
    '''  使用支付宝支付，调用的链接Url
    ''' </summary>
    Public Property aliPayLink As String
    Public Overrides Function ToString() As String
        With Me
            ' A comma inside addr, a name or a phone adds an element when the line is split, which
            ' shifts every later field read by FromStr.
            Return .addr & "," & ConvertDateToUtcMs(.beginDate) & "," & .companyID & "," & .companyName & "," & .contactMan & "," & _
                .contactManPhone & "," & ConvertDateToUtcMs(.createDate) & "," & ConvertDateToUtcMs(.endDate) & "," & _
                .fei & "," & ConvertBooleanToByte(.isEnable) & "," & .servicePhone & "," & .servicePhone2 & "," & .shortName & "," & _
                ConvertDateToUtcMs(.updateDate) & "," & ConvertBooleanToByte(.isSendSms)
        End With
    End Function
    Public Function FromStr(ByVal recStr As String) As Boolean
        ' Split keeps empty elements, so an empty addr still takes up position 0.
        Return FromStr(recStr.Split(","c))
    End Function
    Public Function FromStr(ByVal recArr() As String) As Boolean
        ' Fewer than 15 elements returns False with no field changed, and extra elements are
        ' ignored. Unconvertible numbers make CLng, CDbl or CByte throw instead of returning
        ' False, and any fields assigned before that point keep their new values.
        If recArr Is Nothing OrElse recArr.Length < 15 Then Return False
        Dim i As Integer
        With Me
            i = 0
            .addr = recArr(i)
            i += 1
            .beginDate = GetDateFromUtcMs(CLng(recArr(i)))
            i += 1
            .companyID = recArr(i)
            i += 1
            .companyName = recArr(i)
            i += 1
            .contactMan = recArr(i)
            i += 1
            .contactManPhone = recArr(i)
            i += 1
            .createDate = GetDateFromUtcMs(CLng(recArr(i)))
            i += 1
            .endDate = GetDateFromUtcMs(CLng(recArr(i)))
            i += 1
            .fei = CDbl(recArr(i))
            i += 1
            ' The text must convert with CByte, meaning a whole number from 0 to 255; anything
            ' else throws.
            .isEnable = ConvertByteToBoolean(CByte(recArr(i)))
            i += 1
            .servicePhone = recArr(i)
            i += 1
            .servicePhone2 = recArr(i)
            i += 1
            .shortName = recArr(i)
            i += 1
            .updateDate = GetDateFromUtcMs(CLng(recArr(i)))
            i += 1
            .isSendSms = ConvertByteToBoolean(CByte(recArr(i)))
            ' After this step i is 15, the number of elements read.
            i += 1
        End With
        Return True
    End Function
    ''' <summary>
    ''' Defaults fei to -1 and payMode to 现金交易. servicePhone2 is left Nothing, which concatenates as
    ''' empty text in ToString.
    ''' </summary>
    Public Sub New()
        With Me
            .addr = ""
            .beginDate = Now
            .companyID = ""
            .companyName = ""
            .contactMan = ""
            .contactManPhone = ""
            .createDate = Now
            .endDate = Now
            .fei = -1
            .isEnable = False
            .isSendSms = False
            .servicePhone = ""
            .shortName = ""
            .updateDate = Now
            .microMsgLink = ""
            .aliPayLink = ""
            .payMode = EnumTaxiPayMode.现金交易
        End With
    End Sub
End Class
End Namespace
