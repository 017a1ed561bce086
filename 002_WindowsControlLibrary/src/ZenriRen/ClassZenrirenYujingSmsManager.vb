Imports System.Data.SqlClient

Namespace ZenriRen
    Public Class ClassZenrirenYujingSmsManager
        ''' <summary>
        ''' Opens a connection of its own for one insert and closes it on return. Returns the
        ''' affected row count (1 for a stored row) or -1. The inner overload logs its own errors
        ''' and turns them into -1, so this catch only sees failures to open the connection.
        ''' </summary>
        Public Function Insert(ByVal dbStr As String, ByVal t As ClassZenrirenYujingSms) As Integer
            Try
                Using sqlConn As New SqlConnection(dbStr)
                    sqlConn.Open()
                    Return Insert(sqlConn, t)
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenYujingSmsManager_Insert")
            End Try
            Return -1
        End Function

        ''' <summary>
        ''' Needs an already open connection, which it leaves open. id is not sent, so whatever
        ''' value the object holds there is never stored.
        ''' </summary>
        Public Function Insert(ByVal sqlConn As SqlConnection, ByVal t As ClassZenrirenYujingSms) As Integer
            Try
                Dim s As String = "insert into ZenrirenYujingSms (createDate, Doc_Number, yuJingSite, yuJingContent, rcvPhone, userName, userRole) " &
                    "values (@createDate, @Doc_Number, @yuJingSite, @yuJingContent, @rcvPhone, @userName, @userRole)"
                Using cmd As New SqlCommand(s, sqlConn)
                    With t
                        ' AddWithValue infers each parameter's SQL type from the value's .NET
                        ' type, so createDate goes as a date-time and userRole as an int.
                        cmd.Parameters.AddWithValue("@createDate", .createDate)
                        cmd.Parameters.AddWithValue("@Doc_Number", .Doc_Number)
                        cmd.Parameters.AddWithValue("@yuJingSite", .yuJingSite)
                        cmd.Parameters.AddWithValue("@yuJingContent", .yuJingContent)
                        cmd.Parameters.AddWithValue("@rcvPhone", .rcvPhone)
                        cmd.Parameters.AddWithValue("@userName", .userName)
                        cmd.Parameters.AddWithValue("@userRole", .userRole)
                    End With
                    Return cmd.ExecuteNonQuery
                End Using
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZenrirenYujingSmsManager_Insert")
            End Try
            Return -1
        End Function
    End Class
End Namespace
