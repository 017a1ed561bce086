''' <summary>
''' Holds one work-day record and turns it into a comma-separated line and back. ToString writes the
''' fields in the order Sn, createDate, terminalid, workDay, hex data. FromStr reads them back in
''' that same order from a split array, starting at startIndex.
''' </summary>
Public Class ClassWorkDaySet
    Public Property terminalid As String
    Public Property workDay As Integer
    Public Property data As Byte()
    Public Property createDate As Date = Nothing
    Public Property Sn As Integer
    Public Overrides Function ToString() As String
        ' A null data array is written as empty text, and the dashes are removed from the hex, so
        ' {&H1A, &H2B} becomes "1A2B".
        Return Sn & "," & createDate & "," & terminalid & "," & workDay & "," & BitConverter.ToString(If(data, New Byte() {})).ToString().Replace("-", "")
    End Function
    Public Function FromStr(recStr As String(), startIndex As Integer) As Boolean
        Try
            ' This needs five fields from startIndex onward; with fewer, nothing is assigned and
            ' the function still returns True.
            If recStr.Length >= startIndex + 5 Then
                Sn = CInt(recStr(startIndex))
                startIndex += 1
                createDate = CDate(recStr(startIndex))
                startIndex += 1
                terminalid = recStr(startIndex)
                startIndex += 1
                workDay = CInt(recStr(startIndex))
                startIndex += 1
                data = ConvertHexStringToArray1(recStr(startIndex))
            End If
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassWorkDaySet_FromStr")
        End Try
        ' This is reached only after an exception has been logged; properties parsed before the
        ' failure keep their new values.
        Return False
    End Function
End Class
