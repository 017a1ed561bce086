Namespace GBPlatform
    ''' <summary>
    ''' Raises TimeArrial at most once per calendar day, on the first one-second tick that falls
    ''' within the configured hour.
    ''' </summary>
    Public Class ClassExcuteOnTime
        Public Event TimeArrial(ByVal o As Object, ByVal tag As Object)

        ''' <summary>
        ''' A System.Timers.Timer raises Elapsed on thread-pool threads, so TimeArrial handlers run
        ''' off the UI thread.
        ''' </summary>
        Private WithEvents checkTimer As New System.Timers.Timer(1000)
        Private ReadOnly executeHour As Integer
        Private ReadOnly executeTag As Object
        Private lastDay As Date = Date.MinValue

        Public Sub New(ByVal hour As Integer, ByVal tag As Object)
            executeHour = hour
            executeTag = tag
            checkTimer.AutoReset = True
            checkTimer.Start()
        End Sub

        Private Sub checkTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles checkTimer.Elapsed
            Try
                Dim n As Date = Now
                ' lastDay stops repeats within the hour. With hour 9, only the first tick after
                ' 09:00 fires. An hour outside 0 to 23 never matches, so the event never fires.
                If n.Hour = executeHour AndAlso lastDay <> n.Date Then
                    lastDay = n.Date
                    RaiseEvent TimeArrial(Me, executeTag)
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassExcuteOnTime")
            End Try
        End Sub
    End Class
End Namespace
