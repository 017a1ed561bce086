Namespace My

    ' My.Application is one object per thread, and each one opens its own log file writer. Under
    ' Mono, FileLogTraceListener doesn't share an open file between writers, so a second thread's
    ' log on the same file fails with a sharing violation. One Log serves every thread instead.
    Partial Friend Class MyApplication
        Private Shared ReadOnly processLog As New Global.Microsoft.VisualBasic.Logging.Log

        Public Shadows ReadOnly Property Log As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return processLog
            End Get
        End Property
    End Class
End Namespace
