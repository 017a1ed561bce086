''' <summary>
''' Holds a list of ClassTransLog records together with total fields (fee, time, size, weight,
''' distance and tcCount) stored as plain values. Nothing here derives them from logList, so whoever
''' fills the list must set them too. ToString prints logList through the List's own ToString, which
''' gives its type name rather than its items, and sendMsgList is not printed.
''' </summary>
Public Class ClassTransLogTotalReport
    Public Sub New()
        loadDate = Now()
        materialName = ""
        vehicleNo = ""
    End Sub
    Public Property logList As List(Of ClassTransLog) = New List(Of ClassTransLog)

    Public Property totalFee As Decimal

    Public Property totalTime As Decimal

    Public Property totalSize As Decimal

    Public Property weight As Decimal

    Public Property distance As Decimal

    Public Property tcCount As Integer

    Public Property loadDate As DateTime

    Public Property materialName As String

    Public Property vehicleNo As String

    Public Overrides Function ToString() As String
        With Me
            Return String.Format("distance:{0},loadDate:{1},logList:{2},materialName:{3},tcCount:{4},totalFee:{5},totalSize:{6},totalTime:{7},vehicleNo:{8},weight:{9}",
          .distance, .loadDate, .logList, .materialName,
               .tcCount, .totalFee, .totalSize, .totalTime, .vehicleNo, .weight)
        End With
    End Function
    Public Property sendMsgList As List(Of ClassSendMsg) = New List(Of ClassSendMsg)
End Class
