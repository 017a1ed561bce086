''' <summary>
''' Holds one row of the per-terminal charge report: the terminal and its vehicle number, how many
''' records were counted, the fee per record, the current balance, and a total derived from the
''' count and fee.
''' </summary>
Public Class ClassTaxiFeiRecordReport
    Private yuEValue As Decimal
    Private feiValue As Decimal
    Private totalFeiValue As Decimal
    Private ackCountValue As Integer
    Private terminalIDValue As String
    Private vehicleNoValue As String

    ''' <summary>
    ''' terminalID and vehicleNo start as empty strings rather than Nothing; the numeric properties
    ''' start at 0.
    ''' </summary>
    Public Sub New()
        With Me
            .terminalID = ""
            .vehicleNo = ""
        End With
    End Sub

    ''' <summary>
    ''' Shows totalFei, the computed product, and leaves fei itself out of the text.
    ''' </summary>
    Public Overrides Function ToString() As String
        With Me
            Return String.Format("vehicleNo:{0}, terminalID:{1}, ackCount:{2}, totalFei:{3}, yuE:{4}", _
                                 .vehicleNo, _
                                 .terminalID, _
                                 .ackCount, _
                                 .totalFei, _
                                 .yuE)
        End With
    End Function

    Public Property yuE() As Decimal
        Get
            Return yuEValue
        End Get
        Set(ByVal value As Decimal)
            yuEValue = value
        End Set
    End Property

    Public Property fei() As Decimal
        Get
            Return feiValue
        End Get
        Set(ByVal value As Decimal)
            feiValue = value
        End Set
    End Property
    ''' <summary>
    ''' Get computes fei × ackCount on every read, so it follows later changes to either value. For
    ''' example, fei 2.5 with ackCount 4 gives 10.0.
    ''' </summary>
    Public Property totalFei() As Decimal
        Get
            Return fei * ackCount
        End Get
        Set(ByVal value As Decimal)
            totalFeiValue = value
        End Set
    End Property
    Public Property ackCount() As Integer
        Get
            Return ackCountValue
        End Get
        Set(ByVal value As Integer)
            ackCountValue = value
        End Set
    End Property

    Public Property terminalID() As String
        Get
            Return terminalIDValue
        End Get
        Set(ByVal value As String)
            terminalIDValue = value
        End Set
    End Property

    Public Property vehicleNo() As String
        Get
            Return vehicleNoValue
        End Get
        Set(ByVal value As String)
            vehicleNoValue = value
        End Set
    End Property

End Class
