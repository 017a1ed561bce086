' Tracks one taxi call on a voice channel: the caller, the call index, the source device and the
' voice received as a list of byte chunks, and reports how the call ended through
' userCallAckEvent. Setting IsSendOver to True starts a timer whose length depends on the source
' device and the chunk count. When the timer fires, the event reports either no answer or a
' confirmed answer, depending on IsAcked. Setting IsAcked to True reports a confirmed answer at
' once and stops the timer. Both paths pass the joined voice data from GetVoiceEntireData.
Option Strict On
Imports System.Timers
<Serializable()>
Public Class ClassTaxiCallVoiceChannel
    Implements IDisposable
    Private _userID As String = ""
    ''' <summary>
    ''' The sender argument is the timer when the elapsed handler raises the event and this instance
    ''' when the IsAcked setter raises it; timer-path handlers run on a System.Timers thread-pool
    ''' thread.
    ''' </summary>
    Public Event userCallAckEvent(ByVal o As Object, ByVal callDate As Date, ByVal callIndex As UInt16, ByVal callPhoneNum As String, ByVal callSrc As EnumAccessDeviceType, ByVal userID As String, ByVal acked As Voice.EnumTaxiCallAckResult, ByVal voiceData() As Byte)
    Public Sub New(ByVal userID As String)
        _userID = userID
        Me.AckDate = Now
        Me.AckTid = ""
        Me.AckVno = ""
        Me.callDate = Now
        Me.CallIndex = 0
        Me.CallMsg = ""
        Me.callPhoneNum = ""
        Me.CallSrc = EnumAccessDeviceType.未知
        Me.CallVoiceData = New List(Of Byte())
        Me.Channel = 0
        Me.IsAcked = False
        Me.isBeginSend = False
        ' Assigning False here only stores the value and starts no timer.
        Me.IsSendOver = False
        Me.pressKey = -1
    End Sub
    Public Overrides Function ToString() As String
        Dim str As String = "AckDate:{0}, AckTid:{1}, AckVno:{2}, callDate:{3}, CallIndex:{4}, CallMsg:{5}, callPhoneNum:{6}, CallSrc:{7}, Channel:{8}, IsAcked:{9}, isBeginSend:{10}, IsSendOver:{11}, _userID:{12}"
        Return String.Format(str, Me.AckDate, Me.AckTid, Me.AckVno, Me.callDate, Me.CallIndex, Me.CallMsg, Me.callPhoneNum, Me.CallSrc, Me.Channel, Me.IsAcked, Me.isBeginSend, Me.IsSendOver, Me._userID)
    End Function
    Public Property callDate As Date = Now
    Public Property CallSrc As EnumAccessDeviceType
    Public Property pressKey As Integer
    Public Property Channel As Byte
    Public Property CallIndex As UInt16
    Public Property callPhoneNum As String
    Public Property CallMsg As String
    Public Property CallVoiceData As New List(Of Byte())
    ''' <summary>
    ''' Joins every chunk in list order into one array, growing the result by each chunk's length,
    ''' and returns an empty array when there are no chunks; for chunks of 3 and 2 bytes the result
    ''' has 5 bytes, with the second chunk copied at index 3.
    ''' </summary>
    Public Function GetVoiceEntireData() As Byte()
        Dim resData() As Byte = New Byte(-1) {}
        Dim resIndex As Integer = 0
        For Each sData As Byte() In CallVoiceData
            Array.Resize(resData, resData.Length + sData.Length)
            Array.Copy(sData, 0, resData, resIndex, sData.Length)
            resIndex += sData.Length
        Next
        Return resData
    End Function
    Public Property isBeginSend As Boolean
    Private isSendOverValue As Boolean
    Public Property IsSendOver As Boolean
        Set(ByVal value As Boolean)
            Me.isSendOverValue = value
            If value = True Then
                Try
                    Select Case CallSrc
                        Case EnumAccessDeviceType.卫星定位移动站, EnumAccessDeviceType.智能手机, EnumAccessDeviceType.未知
                            ' The wait is twice 3 s per voice chunk plus 5 s, in milliseconds;
                            ' with 4 chunks that is ((4*3)+5)*1000*2 = 34000 ms.
                            Me.overTimeTimer.Interval = (((CallVoiceData.Count * 3) + 5) * 1000) * 2
                        Case Else
                            ' All other sources wait a fixed 80000 ms.
                            Me.overTimeTimer.Interval = 40000 * 2
                    End Select
                    Me.overTimeTimer.Start()
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallVoiceChannel_IsSendOver:" + ex.StackTrace)
                End Try
            End If
        End Set
        Get
            Return isSendOverValue
        End Get
    End Property

#Region "超时定时器"
    Private WithEvents overTimeTimer As New System.Timers.Timer
    Private Sub overTimeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles overTimeTimer.Elapsed
        Try
            ' IsAcked is read at the moment the timer fires, under the same lock the setter uses.
            If Me.IsAcked = False Then
                RaiseEvent userCallAckEvent(sender, Me.callDate, Me.CallIndex, Me.callPhoneNum, Me.CallSrc, _userID, Voice.EnumTaxiCallAckResult.超时无应答, Me.GetVoiceEntireData)
            Else
                RaiseEvent userCallAckEvent(sender, Me.callDate, Me.CallIndex, Me.callPhoneNum, Me.CallSrc, _userID, Voice.EnumTaxiCallAckResult.已应答_成功确认, Me.GetVoiceEntireData)
            End If
            ' AutoReset is left at its default of True, so the timer is stopped here to report
            ' only once per start.
            With Me.overTimeTimer
                .Stop()
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "overTimeTimer_Elapsed")
        End Try
    End Sub
#End Region

#Region "是否已应答"
    ''' <summary>
    ''' Guards only the stored flag; the setter raises its event after releasing the lock, so
    ''' handlers never run while holding it.
    ''' </summary>
    Private syncLockIsAcked As New Object
    Private isAckedValue As Boolean
    Public Property IsAcked As Boolean
        Set(ByVal value As Boolean)
            SyncLock syncLockIsAcked
                isAckedValue = value
            End SyncLock
            If value = True Then
                Try
                    ' Only an assignment of True reports the acknowledged result. The
                    ' assignment in the constructor sets False and reports nothing.
                    RaiseEvent userCallAckEvent(Me, Me.callDate, Me.CallIndex, Me.callPhoneNum, Me.CallSrc, _userID, Voice.EnumTaxiCallAckResult.已应答_成功确认, Me.GetVoiceEntireData)
                    ' Stopping the timer keeps a countdown started by IsSendOver from reporting
                    ' this answered call again later.
                    With Me.overTimeTimer
                        .Stop()
                    End With
                Catch ex As Exception
                    My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallVoiceChannel_IsAcked" + ex.StackTrace)
                End Try
            End If
        End Set
        Get
            SyncLock syncLockIsAcked
                Return isAckedValue
            End SyncLock
        End Get
    End Property

#End Region

    Public Property AckVno As String
    Public Property AckTid As String
    Public Property AckDate As Date
#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing; cleanup runs on both paths because the
        ' disposing branch is empty.
        If Not Me.disposedValue Then
            If disposing Then
            End If
            With Me
                .CallVoiceData = Nothing
                If .overTimeTimer IsNot Nothing Then
                    .overTimeTimer.Stop()
                    .overTimeTimer.Dispose()
                End If
                ' Assigning Nothing to the WithEvents field also detaches the Elapsed handler.
                .overTimeTimer = Nothing
            End With
        End If
        Me.disposedValue = True
    End Sub


    ' 此代码添加的目的是实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
