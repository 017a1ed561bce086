''' <summary>
''' ClassSharePoint
''' </summary>
''' 
Public Class ClassSharePoint

    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Sub New()
        ' Starts the three string properties as empty strings rather than Nothing; the numeric
        ' ones keep their default of zero.
        With Me
            .memo = ""
            .tidList = ""
            .groupName = ""
        End With
    End Sub


    Overrides Function ToString() As String
        With Me
            ' Fields are written in the order FromStr reads them back; tidList may itself hold
            ' commas, so the number of parts varies.
            Return .shareMan & "," & .sn & "," & .lat & "," & .lng & "," & .tidList & "," & .memo & "," & .groupName
        End With
    End Function

    Function FromStr(ByVal smStr As String) As Boolean
        Try

            Dim d() As String = smStr.Split(",")
            If d.Length < 6 Then
                Return False
            End If

            Dim i As Int32 = 0


            With Me
                .shareMan = d(i)
                i = i + 1
                .sn = d(i)
                i = i + 1
                .lat = d(i)
                i = i + 1
                .lng = d(i)
                i = i + 1
                ' Every part beyond the six fixed ones belongs to tidList, with at least one. For
                ' example, "1,2,3.5,4.5,a,b,c,m,g" has 9 parts, giving tidList "a,b,c", memo "m"
                ' and groupName "g"; with exactly 6 parts groupName becomes "".
                Dim tidCount As Int32 = Math.Max(1, d.Length - 6)
                .tidList = String.Join(",", d, i, tidCount)
                i = i + tidCount
                .memo = d(i)
                i = i + 1
                If i < d.Length Then .groupName = d(i) Else .groupName = ""
                i = i + 1
            End With

            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassSharePoint_FromStr")
        End Try
        Return False
    End Function

    Property groupName As String
    Property memo As String
    Property shareMan As Int32
    Property tidList As String
    Property lat As Double
    Property lng As Double
    Property sn As Int32
End Class
