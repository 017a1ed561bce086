''' <summary>
''' Holds one health record: who it belongs to, which terminal sent it, when, a health code and free
''' text, plus the sn key. ToString and FromString turn the record into, and back from, one
''' six-field comma-separated line in the order sn, terminalid, createDate, healthId, healthInfo,
''' humanName.
''' </summary>
Public Class ClassHealthInfo
    Public Property humanName As String

    Public Property createDate As Date
    Public Property healthInfo As String
    Public Property healthId As EnumHealthID
    Public Property terminalid As String
    ''' <summary>
    ''' 主键，自动增加
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property sn As Integer

    Public Sub New()
        With Me
            .terminalid = ""
            .healthInfo = ""
            .createDate = Now
            .humanName = ""
        End With
    End Sub

    Public Overrides Function ToString() As String
        Dim healthId8bit As Byte = Me.healthId
        With Me
            ' healthId is written as a Byte, so its value must fit 0–255. Commas inside healthInfo
            ' become full-width commas, so they do not add extra fields when the line is split.
            Return String.Format("{0},{1},{2},{3},{4},{5}", .sn, .terminalid, .createDate, healthId8bit, .healthInfo.Replace(",", "，"), .humanName)
        End With
    End Function

    Public Function FromString(ByVal recArr() As String) As Boolean
        Dim i As Integer = 0
        With Me
            ' Fewer than six fields returns False and leaves the object unchanged. Extra fields
            ' are ignored. Text that cannot convert throws to the caller.
            If recArr.Length < 6 Then
                Return False
            End If
            .sn = recArr(i) : i += 1
            .terminalid = recArr(i) : i += 1
            .createDate = recArr(i) : i += 1
            .healthId = CInt(recArr(i)) : i += 1
            .healthInfo = recArr(i) : i += 1
            .humanName = recArr(i) : i += 1
            Return True
        End With
    End Function

End Class
