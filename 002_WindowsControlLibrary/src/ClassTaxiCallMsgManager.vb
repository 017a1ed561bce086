Imports System.Data.SqlClient

''' <summary>
''' Reads and updates rows of the taxiCallMsg table. Each operation has a connection-string overload
''' that opens its own connection and delegates to an overload taking an already open SqlConnection.
''' Failures are logged and turned into Nothing or -1 rather than thrown, so callers must check the
''' result.
''' </summary>
Public Class ClassTaxiCallMsgManager
    Public Function GetClassByCallIDCallPhone(ByVal dbStr As String, ByVal callID As Integer, ByVal callPhone As String) As ClassTaxiCallMsg
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                ' Returning inside Using still disposes the connection. Errors in the inner
                ' overload are logged there and never reach this catch.
                Return GetClassByCallIDCallPhone(sqlConn, callID, callPhone)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_GetClassByCallIDCallPhone")
        End Try
        Return Nothing
    End Function

    Public Function GetClassByCallIDCallPhone(ByVal sqlConn As SqlConnection, ByVal callID As Integer, ByVal callPhone As String) As ClassTaxiCallMsg
        Try
            ' Sorting by sn descending and taking one row yields the newest call that matches both
            ' the ID and the phone.
            Using cmd As New SqlCommand("select top 1 * from taxiCallMsg where callID=@callID and callPhone=@callPhone order by sn desc", sqlConn)
                cmd.Parameters.AddWithValue("@callID", callID)
                cmd.Parameters.AddWithValue("@callPhone", callPhone)
                Using r = cmd.ExecuteReader
                    ' The loop runs at most once: the first row is returned, and an empty result
                    ' falls through to Nothing.
                    While r.Read
                        Return GetClassFromReader(r)
                    End While
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_GetClassByCallIDCallPhone")
        End Try
        Return Nothing
    End Function

    Public Function Update(ByVal dbStr As String, ByVal callID As Integer, ByVal sn As Integer, ByVal depAddr As String) As Integer
        Try
            Using sqlConn As New SqlConnection(dbStr)
                sqlConn.Open()
                Using cmd As New SqlCommand("update taxiCallMsg set callID=@callID, depAddr=@depAddr where sn=@sn", sqlConn)
                    cmd.Parameters.AddWithValue("@callID", callID)
                    cmd.Parameters.AddWithValue("@depAddr", depAddr)
                    cmd.Parameters.AddWithValue("@sn", sn)
                    ' Returns the number of affected rows, which is 0 when no row has this sn.
                    Return cmd.ExecuteNonQuery
                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_Update")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Maps the current reader row to a ClassTaxiCallMsg, so the reader must already be positioned
    ''' by Read.
    ''' </summary>
    Public Function GetClassFromReader(ByVal r As SqlDataReader) As ClassTaxiCallMsg
        Try
            Dim tcm As New ClassTaxiCallMsg
            With tcm
                .sn = CInt(r("sn"))
                .callID = CInt(r("callID"))
                .callDate = CDate(r("callDate"))
                ' Byte columns go through CByte before the enum cast, so stored values must fit in
                ' 0 to 255.
                .callSrc = CType(CByte(r("callSrc")), EnumAccessDeviceType)
                .createDate = CDate(r("createDate"))
                .callType = CType(CByte(r("callType")), EnumTaxiCallType)
                ' Text columns are trimmed, which removes the padding from fixed-width char
                ' columns.
                .callPhone = Trim(CStr(r("callPhone")))
                .callContent = Trim(CStr(r("callContent")))
                .depLng = CDbl(r("depLng"))
                .depLat = CDbl(r("depLat"))
                .depAddr = Trim(CStr(r("depAddr")))
                .destLng = CDbl(r("destLng"))
                .destLat = CDbl(r("destLat"))
                .destAddr = Trim(CStr(r("destAddr")))
                .companyID = Trim(CStr(r("companyId")))
                .isAcked = CType(CByte(r("isAcked")), Voice.EnumTaxiCallAckResult)
                .ackVno = Trim(CStr(r("ackVno")))
                .ackPhone = Trim(CStr(r("ackPhone")))
                .yuYueDate = CDate(r("yuYueDate"))
                .personCount = CInt(r("personCount"))
                .xiaoFei = CDbl(r("xiaoFei"))
            End With
            Return tcm
        Catch ex As Exception
            ' A null or mistyped column makes a cast throw, so the whole row yields Nothing rather
            ' than a partly filled object.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiCallMsgManager_GetClassFromReader")
        End Try
        Return Nothing
    End Function
End Class
