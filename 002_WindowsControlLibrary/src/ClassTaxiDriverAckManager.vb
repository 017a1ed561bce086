''' <summary>
''' Data holders for driver acknowledgements of taxi calls, and per-vehicle reports that group them.
''' ClassTaxiDriverAckInfoReport holds one vehicle number and several
''' ClassTaxiDriverAckInfoReportSub buckets. Each bucket pairs a list of ClassTaxiDriverAckInfo
''' records with a decimal total. Nothing here fills the lists or sums totalFei, so keeping them
''' consistent is up to the code that builds the report.
''' </summary>
Public Class ClassTaxiDriverAckInfoReport
    Public Sub New()


    End Sub
    Property vno As String = ""
    ''' <summary>
    ''' tradeReviewing and allStatus have no initializer, so they are Nothing until assigned, unlike
    ''' the three buckets below, which each start with an empty list.
    ''' </summary>
    Property tradeReviewing As ClassTaxiDriverAckInfoReportSub
    Property notPay As ClassTaxiDriverAckInfoReportSub = New ClassTaxiDriverAckInfoReportSub
    Property tradeReviewed As ClassTaxiDriverAckInfoReportSub = New ClassTaxiDriverAckInfoReportSub
    Property payed As ClassTaxiDriverAckInfoReportSub = New ClassTaxiDriverAckInfoReportSub
    '所有状态
    Property allStatus As ClassTaxiDriverAckInfoReportSub

End Class
Public Class ClassTaxiDriverAckInfoReportSub
    Property ackInfoList As List(Of ClassTaxiDriverAckInfo) = New List(Of ClassTaxiDriverAckInfo)
    ''' <summary>
    ''' totalFei stays 0 until something sets it; it is not derived from ackInfoList.
    ''' </summary>
    Property totalFei As Decimal
End Class
Public Class ClassTaxiDriverAckInfo
    ''' <summary>
    ''' The constructor sets the string fields to "" rather than Nothing, so ToString and
    ''' comparisons see empty text.
    ''' </summary>
    Public Sub New()
        With Me
            .ackDriverPhone = ""
            .ackTid = ""
            .ackVno = ""
            .callPhoneNum = ""
            .companyID = ""
            .createDate = Now
            .depAddr = ""
            .destAddr = ""
        End With
    End Sub
    '反馈支付，反馈费用时，记录司机id的数据库sn
    Public Property feiDbSn As Integer
    Public Property driverPayStatus As EnumPayStatus
    Public Property fei As Decimal '顾客应支付的费用
    Public Property passengerPayStatus As EnumPayStatus
    Public Property success As Boolean
    Public Property ackLat As Double
    Public Property ackLng As Double
    Public Property callSrc As EnumAccessDeviceType
    Public Property callPhoneNum As String
    Public Property oprState As EnumDatabaseOprState
    Public Property sn As Integer
    Public Property ackTid As String
    Public Property ackVno As String
    Public Property ackDriverPhone As String
    Public Property callId As UShort
    Public Property companyID As String
    '创建日期
    Public Property createDate As DateTime = Now
    Public Overrides Function ToString() As String
        With Me
            ' Only identity, location and call fields are formatted; fee, payment status, feiDbSn
            ' and addresses are not in the text.
            Return String.Format(".ackDriverPhone:{0}, ackLat:{1}, ackLng:{2}, ackTid:{3}, ackVno:{4}, callId:{5}," & _
                                 " callPhoneNum:{6}, callSrc:{7}, companyID:{8}, createDate:{9}, oprState:{10}, sn:{11}, success:{12}", _
                                 .ackDriverPhone, .ackLat, .ackLng, .ackTid, .ackVno, .callId, .callPhoneNum, _
                                 .callSrc, .companyID, .createDate, .oprState, .sn, .success)

        End With

    End Function
    Public Property depAddr As String
    Public Property destAddr As String
End Class
