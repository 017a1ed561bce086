Namespace GBPlatform
''' <summary>
''' A text question sent down with its candidate answers. SerialNoForAck is held here but neither
''' written by ToBytes nor read by FromBytes.
''' </summary>
Public Class ClassGBQuestionDownload
   

    Property SerialNoForAck As UInt16
    Property MsgFlag As EnumGBTextMsgFlag

    ''' <summary>
    ''' One-byte length of the encoded question, refreshed whenever Questions is assigned.
    ''' </summary>
    Private _QuestionContentLen As Byte
    Private _Questions As String

    ReadOnly Property QuestionContentLen As Byte
        Get
            Return _QuestionContentLen
        End Get
    End Property
    Property Questions As String
        Set(ByVal value As String)
            ' Caches the byte length. A question over 255 encoded bytes makes this narrowing
            ' throw.
            _QuestionContentLen = ConvertStringToArray(value).Length
            _Questions = value
        End Set
        Get
            Return _Questions
        End Get
    End Property
    Property QuestionAnswerList As New List(Of ClassGBQuestionAnswer)


    ''' <summary>
    ''' Layout is a flag byte, a question length byte, the question bytes, then each answer as an ID
    ''' byte, a two-byte length and its content. For example, a 6-byte question with one 4-byte
    ''' answer gives 2 + 6 + 7 = 15 bytes.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Try
            ' Sized from the cached length, so the question must have been assigned through the
            ' Questions property.
            Dim rb = New Byte(2 + QuestionContentLen - 1) {}
            With Me
                Dim ts = 0
                rb(ts) = .MsgFlag
                ts += 1
                rb(ts) = .QuestionContentLen
                ts += 1
                Dim bytesq = ConvertStringToArray(.Questions)
                Array.Copy(bytesq, 0, rb, ts, bytesq.Length)
                ts += bytesq.Length
                For Each s In .QuestionAnswerList
                    Dim bytesc = s.ToBytes
                    ' Answers whose ToBytes failed are skipped rather than aborting the whole
                    ' body.
                    If bytesc IsNot Nothing Then
                        Array.Resize(rb, rb.Length + bytesc.Length)
                        Array.Copy(bytesc, 0, rb, ts, bytesc.Length)
                        ts += bytesc.Length
                    End If
                Next
            End With
            Return rb
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassQuestionDownload_ToBytes")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses the ToBytes layout and appends answers to QuestionAnswerList without clearing it.
    ''' Returns False on the first failed answer or on any exception.
    ''' </summary>
    Public Function FromBytes(ByVal body() As Byte) As Boolean
        Try
            With Me
                Dim ts = 0
                .MsgFlag = body(ts)
                ts += 1
                Dim len = body(ts)
                ts += 1
                Dim bytesc = New Byte(len - 1) {}
                Array.Copy(body, ts, bytesc, 0, bytesc.Length)
                .Questions = GetStringFromByteArray(bytesc)
                ts += bytesc.Length

                ' Answers have no count field, so the remaining bytes decide how many are read.
                While ts < body.Length
                    Dim c As New ClassGBQuestionAnswer
                    ' The offset is passed by reference and comes back advanced past the answer
                    ' just read.
                    Dim r = c.FromBytes(ts, body)
                    If Not r Then Return False
                    .QuestionAnswerList.Add(c)
                End While
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassQuestionDownload_FromBytes")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Appends without checking for a duplicate ID. IsContainsAnswerId can be used to check first.
    ''' </summary>
    Public Sub AddAnswer(ByVal answerId As Byte, ByVal answerContent As String)
        Dim q As ClassGBQuestionAnswer
        Try
            With Me
                q = New ClassGBQuestionAnswer
                With q
                    .AnswerID = answerId
                    .AnswerContent = answerContent
                End With
                .QuestionAnswerList.Add(q)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddAnswer")
        End Try
    End Sub
    ''' <summary>
    ''' Converts the flag object to its byte. The answer list is left unchanged.
    ''' </summary>
    Public Sub Add(ByVal questionS As String, ByVal tmf As ClassGBTextMsgFlag)
        Try
            With Me
                Dim flag = tmf.ToByte
                .MsgFlag = flag
                .Questions = questionS
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassQuestionDownload_Add")
        End Try
    End Sub

    '是否包含该答案ID,如果是则返回索引，否则返回-1
    Function IsContainsAnswerId(ByVal answerId As Byte) As Integer
        ' Counts the position by hand because For Each gives no index. The first matching ID wins.
        Dim Tmp As Integer = 0
        Try
            For Each ss In QuestionAnswerList
                If ss.AnswerID = answerId Then
                    Return Tmp
                End If
                Tmp += 1
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "IsContainsAnswerId")
        End Try
        Return -1
    End Function

End Class

''' <summary>
''' One answer: an ID byte, a two-byte content length, then the content bytes.
''' </summary>
Public Class ClassGBQuestionAnswer
    Property AnswerID As Byte

    Private _AnswerContentLen As UInt16
    Private _AnswerContent As String

    ReadOnly Property AnswerContentLen As UInt16
        Get
            Return _AnswerContentLen
        End Get
    End Property
    Property AnswerContent As String
        Set(ByVal value As String)
            ' UInt16 length cache that ToBytes uses to size the record.
            _AnswerContentLen = ConvertStringToArray(value).Length
            _AnswerContent = value
        End Set
        Get
            Return _AnswerContent
        End Get
    End Property

    Public Function ToBytes() As Byte()
        Try
            With Me
                Dim rb = New Byte(0) {}
                ' Starts empty and grows once to the full record size.
                Array.Resize(rb, 0)
                Dim ts = 0
                ' The record is the ID byte, two length bytes and the content. For example,
                ' content encoding to 10 bytes gives a 13-byte record.
                Dim dwlen As UInt16 = 3 + .AnswerContentLen
                Array.Resize(rb, rb.Length + dwlen)
                rb(ts) = .AnswerID
                ts += 1
                Dim bytesq = ConvertShortToArray(.AnswerContentLen)
                Array.Copy(bytesq, 0, rb, ts, 2)
                ts += 2
                Dim bytesc = ConvertStringToArray(.AnswerContent)
                Array.Copy(bytesc, 0, rb, ts, bytesc.Length)
                ts += bytesc.Length
                Return rb
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassQuestionAnswer_ToBytes")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads one answer at i and leaves i just past it. The offset comes first here, unlike
    ''' ClassGBInfomationDDSubItem.FromBytes.
    ''' </summary>
    Public Function FromBytes(ByRef i As Integer, ByVal body() As Byte) As Boolean
        Try
            With Me
                .AnswerID = body(i)
                i += 1
                Dim bytesLen() As Byte = New Byte(0) {}
                Dim len = GetWordFromByte(body, i)
                i += 2
                ' Resized to the decoded length. A length of zero gives empty content.
                Array.Resize(bytesLen, len)
                Array.Copy(body, i, bytesLen, 0, bytesLen.Length)
                .AnswerContent = GetStringFromByteArray(bytesLen)
                i += bytesLen.Length
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassQuestionAnswer_FromBytes")
        End Try
        Return False
    End Function
End Class

''' <summary>
''' Pairs an answer serial number with the chosen answer ID. No serialization is defined for it
''' here.
''' </summary>
Public Class ClassGBQuestionAnswerAction
    Property AnswerSerialNo As UInt16
    Property AnswerID As Byte
End Class

End Namespace
