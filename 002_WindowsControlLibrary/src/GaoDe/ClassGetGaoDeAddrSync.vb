Imports System.Threading
Namespace GaoDe
<Serializable()>
Public Class ClassGetGaoDeAddrSync
    ''' <summary>
    ''' Reassigned on every GetAddr call; because it is declared WithEvents, each assignment moves
    ''' the recGaoDeAddr handler onto the new instance, so only that instance's event reaches
    ''' gaoDeApi_recGaoDeAddr.
    ''' </summary>
    WithEvents gaoDeApi As ClassGaoDeApi
    Private hasRecResult As Boolean = False
    <NonSerialized()>
    Private sp As System.Threading.AutoResetEvent = New AutoResetEvent(False)
    Dim gaoDeResult As GaoDeAddrResult = New GaoDeAddrResult '高德反地址解析结果

#Region "获取地址方法"
    Public Function GetAddr(ByVal key As String, ByVal lng As Double, ByVal lat As Double,
                            ByVal rowIndex As Integer) As GaoDeAddrResult
        Try
            gaoDeApi = New ClassGaoDeApi(key)
            hasRecResult = False
            ' Reset clears a signal left over from an earlier call. Without it, WaitOne could
            ' return at once and report failure before the new reply arrives.
            sp.Reset()
            gaoDeApi.GetGaoDeAddr(lng, lat, rowIndex)
            ' Returns after sp.Set in the handler or after 10000 ms. A timeout does not throw.
            sp.WaitOne(10000) '设置超时时间为10秒  
            If hasRecResult Then '有返回地址解析结果
                gaoDeResult.success = True
                Return gaoDeResult
            Else '10秒内未返回地址解析结果，退出
                ' gaoDeResult is the field, so a timeout returns whatever object it last held,
                ' which may be an earlier call's result, now marked unsuccessful.
                gaoDeResult.success = False
                Return gaoDeResult
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGetGaoDeAddrSync_GetAddr")
            gaoDeResult.success = False
            Return gaoDeResult
        End Try

    End Function
#End Region

    Private Sub gaoDeApi_recGaoDeAddr(ByVal o As Object, ByVal GaoDeAddrResult As GaoDeAddrResult, ByVal lng As Double,
                                    ByVal lat As Double,
                                    ByVal recommandStr As String) Handles gaoDeApi.recGaoDeAddr


        hasRecResult = True
        ' The handler's object replaces gaoDeResult, and GetAddr then sets success on it.
        gaoDeResult = GaoDeAddrResult
        sp.Set()
    End Sub


End Class
End Namespace
