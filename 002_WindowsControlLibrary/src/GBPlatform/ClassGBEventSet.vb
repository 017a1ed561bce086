Namespace GBPlatform
''' <summary>
''' Holds one event-setting command: a set type plus a list of sub-items, serialized to and parsed
''' from a byte body.
''' </summary>
Public Class ClassGBEventSet

    ''' <summary>
    ''' Sub-items in wire order. Tobytes writes their count as one byte, so a count above 255 makes
    ''' CByte throw, and the catch turns that into a Nothing result.
    ''' </summary>
    Property EventSetlist As New List(Of ClassGBEventSetSubContent)

    Property EventSetType As EnumGBEventSetType

    ''' <summary>
    ''' Builds the body as a type byte, a count byte, then the sub-item bytes from GetEventSet for
    ''' the current type. For example, type 1 with one item of ID 5 whose content encodes to 2 bytes
    ''' gives 1,1,5,2,c0,c1. If anything throws, it logs and returns Nothing.
    ''' </summary>
    Public Function Tobytes() As Byte()
        Try
            With Me
                Dim ts As Integer = 0
                ' Two-byte header. Array.Resize grows it later and keeps these bytes in place.
                Dim returnBytes = New Byte(1) {}
                returnBytes(ts) = CByte(.EventSetType)
                ts += 1
                returnBytes(ts) = CByte((.EventSetlist.Count))
                ts += 1
                ' The header type is passed on so the sub-item layout matches the type byte
                ' already written.
                Dim tempbytes = GetEventSet(.EventSetType)
                Array.Resize(returnBytes, returnBytes.Length + tempbytes.Length)
                Array.Copy(tempbytes, 0, returnBytes, ts, tempbytes.Length)
                Return returnBytes
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassEventSet_Tobytes")
        End Try
        Return Nothing
    End Function

    '事件设置时,将事件设置列表逐一转换为字节数组
    Public Function GetEventSet(ByVal eventType As EnumGBEventSetType) As Byte()
        Dim returnBytes = New Byte(0) {}
        ' Shrinks the array to zero length, so an empty list yields an empty array and each item
        ' appends at the old end.
        Array.Resize(returnBytes, 0)
        Try
            For Each sub2 In EventSetlist
                Dim subs = sub2
                Dim ts = returnBytes.Length '当前结束位置
                ' The delete-specific-items type writes only one ID byte per item. Every other
                ' type writes the ID, a length byte, then the content bytes.
                If eventType = EnumGBEventSetType.删除特定几项事件 Then
                    Array.Resize(returnBytes, 1 + returnBytes.Length)
                    returnBytes(ts) = subs.EventSetSubID
                Else
                    ' The length is the byte count cached when EventSetSubContent was assigned, so
                    ' content must go through that property for the reserved space to match the
                    ' bytes copied.
                    Array.Resize(returnBytes, subs.EventSetSubContentLen + 2 + returnBytes.Length)
                    returnBytes(ts) = subs.EventSetSubID
                    ts += 1
                    returnBytes(ts) = subs.EventSetSubContentLen
                    ts += 1
                    Dim bytes = ConvertStringToArray(subs.EventSetSubContent)
                    Array.Copy(bytes, 0, returnBytes, ts, bytes.Length)
                End If
            Next
        Catch ex As Exception
            ' On failure the bytes built so far are returned, not Nothing.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetEventSet")
        End Try
        Return returnBytes
    End Function

    ''' <summary>
    ''' Parses a body in the Tobytes layout and appends to EventSetlist without clearing it. Returns
    ''' True for types 0 to 4, and False for any other type or an exception.
    ''' </summary>
    Public Function FromBytes(ByVal body() As Byte) As Boolean
        Try
            Dim ts = 0
            Dim setType As EnumGBEventSetType = body(ts)
            Me.EventSetType = setType
            ts += 1
            ' Type 0 carries nothing after the type byte, type 4 lists bare IDs, and types 1 to 3
            ' carry ID, length and content records.
            Select Case CByte(setType)
                Case 0
                    Return True
                Case 4
                    ' Skips the count byte. The number of IDs comes from the remaining length
                    ' instead.
                    ts += 1
                    Dim newBody(body.Length - ts - 1) As Byte
                    Array.Copy(body, ts, newBody, 0, newBody.Length)
                    ' Example: body 4,2,7,9 yields two items with IDs 7 and 9 and no content.
                    For i = 0 To newBody.Length - 1
                        Dim subID = newBody(i)
                        Dim es As New ClassGBEventSetSubContent
                        With es
                            .EventSetSubID = subID
                        End With
                        Me.EventSetlist.Add(es)
                    Next
                    Return True
                Case 1, 2, 3
                    ' Skips the count byte again. Records are read until the body ends, so a
                    ' truncated last record makes Array.Copy throw and the method return False.
                    ts += 1
                    Dim eventTmp As ClassGBEventSetSubContent
                    Dim eventStr As String
                    While ts < body.Length
                        Dim subID = body(ts)
                        ts += 1
                        Dim EventLen = body(ts)
                        ts += 1
                        Dim bytes = New Byte(EventLen - 1) {}
                        Array.Copy(body, ts, bytes, 0, bytes.Length)
                        ts += bytes.Length
                        eventStr = GetStringFromByteArray(bytes)
                        eventTmp = New ClassGBEventSetSubContent
                        With eventTmp
                            .EventSetSubID = subID
                            .EventSetSubContent = eventStr
                        End With
                        Me.EventSetlist.Add(eventTmp)
                    End While
                    Return True
            End Select

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassEventSet_FromBytes")
        End Try
        Return False
    End Function
    Public Sub Add(ByVal EventSetType As EnumGBEventSetType, ByVal EventSetSubID As Byte, ByVal EventSetSubContent As String)
        Dim q As ClassGBEventSetSubContent
        Try
            With Me
                .EventSetType = EventSetType
                q = New ClassGBEventSetSubContent
                With q
                    .EventSetSubID = EventSetSubID
                    .EventSetSubContent = EventSetSubContent
                End With
                .EventSetlist.Add(q)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassEventSet_Add")
            Throw
        End Try
    End Sub
End Class

''' <summary>
''' One event sub-item. Its content length is derived from the content, never set directly.
''' </summary>
Public Class ClassGBEventSetSubContent

    Property EventSetSubID As Byte

    Private _EventSetSubContentLen As Byte
    Private _EventSetSubContent As String

    ReadOnly Property EventSetSubContentLen As Byte
        Get
            Return _EventSetSubContentLen
        End Get
    End Property
    Property EventSetSubContent As String
        Get
            Return _EventSetSubContent
        End Get
        Set(ByVal value As String)
            ' Caches the encoded byte length in one byte so serializers can size buffers before
            ' encoding. Content that encodes to more than 255 bytes makes this narrowing throw.
            _EventSetSubContentLen = ConvertStringToArray(value).Length
            _EventSetSubContent = value
        End Set
    End Property

End Class


End Namespace
