' Turns the event-based tips request into a blocking call. GetTips starts the request, then waits
' up to 10 seconds on an AutoResetEvent, which the recGaoDeTips handler signals after storing the
' result and the raw text. The success flag of the returned object tells whether a reply arrived
' in time.
Imports System.Threading
Namespace GaoDe
<Serializable()>
Public Class ClassGetGaoDeTipsSync
    WithEvents gaoDeApi As ClassGaoDeTipsApi
    Private hasRecResult As Boolean = False
    <NonSerialized()>
    Private sp As System.Threading.AutoResetEvent = New AutoResetEvent(False)
    Private gaoDeResult As ClassGaoDeTipsResult = New ClassGaoDeTipsResult
    Private recStrValue As String
    Public Property recStr As String
        Get
            Return recStrValue
        End Get
        Set(ByVal value As String)
            recStrValue = value
        End Set
    End Property
#Region "获取地址方法"
    Public Function GetTips(ByVal key As String, ByVal keyWords As String, Optional city As String = "") As ClassGaoDeTipsResult
        Try
            gaoDeApi = New ClassGaoDeTipsApi(key)
            hasRecResult = False
            sp.Reset()
            gaoDeApi.GetGaoDeTips(keyWords, city)
            ' If the request fails before raising its event, nothing signals sp, so this wait runs
            ' the full 10 seconds.
            sp.WaitOne(10000) '设置超时时间为10秒  
            If hasRecResult Then '有返回地址解析结果
                gaoDeResult.success = True
                Return gaoDeResult
            Else '10秒内未返回地址解析结果，退出
                ' On timeout, the object returned is whatever result this instance held before,
                ' with success set to False.
                gaoDeResult.success = False
                Return gaoDeResult
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGetGaoDeTipsSync_GetTips")
            gaoDeResult.success = False
            Return gaoDeResult
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Runs on the thread that completes the web response. The result is stored before Set so that
    ''' GetTips can read it once WaitOne returns.
    ''' </summary>
    Private Sub gaoDeApi_recGaoDeAddr(ByVal o As Object, ByVal GaoDeAddrResult As ClassGaoDeTipsResult, ByVal recStr As String) Handles gaoDeApi.recGaoDeTips
        hasRecResult = True
        gaoDeResult = GaoDeAddrResult
        Me.recStr = recStr
        sp.Set()
    End Sub
End Class
End Namespace
