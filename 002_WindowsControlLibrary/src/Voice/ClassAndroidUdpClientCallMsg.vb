Namespace Voice
''' <summary>
''' A serializable record of one passenger call: where it came from, its route, its company, who
''' accepted it and when. The Now defaults are taken when each instance is constructed, not when the
''' type loads.
''' </summary>
<Serializable()>
Public Class ClassAndroidUdpClientCallMsg
    Public Property callID As Integer
    Public Property callDate As DateTime = Now
    Public Property callSrc As EnumAccessDeviceType
    Public Property createDate As Date = Now
    Public Property callPhone As String = ""
    Public Property depLng As Double
    Public Property depLat As Double
    Public Property depAddr As String = ""
    Public Property destLng As Double
    Public Property destLat As Double
    Public Property destAddr As String = ""
    Public Property companyID As String = ""
    ''' <summary>
    ''' Starts as the 未知_失败 result and changes only when SetAcked assigns another value or the
    ''' property is set directly.
    ''' </summary>
    Public Property isAcked As EnumTaxiCallAckResult = EnumTaxiCallAckResult.未知_失败
    Public Property ackVno As String = ""
    Public Property navDistance As Decimal
    Public Property xiaoFei As Double

    Public Property passengerTid As String = ""
    Public Property ackTid As String = ""
    Public Property startTime As Date = Now
    Public Property endTime As Date = Now
    Public Property netCallState As EnumAppUdpCmd

    ''' <summary>
    ''' Maps a call index, boxed as UShort, to the terminal ids that call was sent to. A lookup with
    ''' an Integer of the same value would not match, because a boxed UShort never equals a boxed
    ''' Integer. The three methods below read and write it only while holding its SyncRoot lock.
    ''' </summary>
    Private ReadOnly driverListSendedTo As New Hashtable

    Public Sub SetAcked(ByVal result As EnumTaxiCallAckResult)
        isAcked = result
    End Sub

    ''' <summary>
    ''' Stores a copy of tidList, so later changes to the caller's list do not reach the stored one.
    ''' Saving the same callIndex again replaces the earlier list.
    ''' </summary>
    Public Sub SaveDriverListSendedTo(ByVal callIndex As UShort, ByVal tidList As List(Of String))
        SyncLock driverListSendedTo.SyncRoot
            driverListSendedTo(callIndex) = New List(Of String)(tidList)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a fresh copy, so callers can change it freely. An index that was never saved gives
    ''' an empty list rather than Nothing.
    ''' </summary>
    Public Function GetTidListSendCalInfoToDriver(ByVal callIndex As UShort) As List(Of String)
        SyncLock driverListSendedTo.SyncRoot
            Dim tidList As List(Of String) = driverListSendedTo(callIndex)
            If tidList Is Nothing Then Return New List(Of String)
            Return New List(Of String)(tidList)
        End SyncLock
    End Function

    ''' <summary>
    ''' Edits the stored list in place and removes only the first occurrence of tid. An unknown
    ''' index or an absent tid does nothing.
    ''' </summary>
    Public Sub RemoveSendCallInfoToDriver(ByVal tid As String, ByVal callIndex As UShort)
        SyncLock driverListSendedTo.SyncRoot
            Dim tidList As List(Of String) = driverListSendedTo(callIndex)
            If tidList IsNot Nothing Then tidList.Remove(tid)
        End SyncLock
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("callID:{0},callPhone:{1},passengerTid:{2},companyID:{3},isAcked:{4},ackTid:{5},ackVno:{6},callDate:{7}", callID, callPhone, passengerTid, companyID, isAcked, ackTid, ackVno, callDate)
    End Function
End Class
End Namespace
