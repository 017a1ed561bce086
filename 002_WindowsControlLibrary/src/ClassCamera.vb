''' <summary>
''' Collects one camera's multimedia upload, which arrives as numbered packets, and rebuilds it.
''' Packets sit in a list sorted by number and guarded by a lock, so calls from several threads see
''' a consistent set. CheckRequireList reports the numbers missing between the lowest and highest
''' received, GetMaxPhotoNum gives the highest, and GetPhotoData joins all packets in number order.
''' Dispose clears the packets and drops Tag.
''' </summary>
Public Class ClassCamera
    Implements IDisposable
    Public Property CameraNo As Integer
    Public Property Terminalid As String = ""
    Public Property Lng As Single
    Public Property Lat As Single
    Public Property Speed As Integer
    Public Property PhotoNum As Integer
    Public Property LastRecTime As Date = Now
    Public Property CreateTime As Date = Now
    Public Property mmType As EnumMultiMediaType
    Public Property mmFormat As GBPlatform.EnumGBMultiMediaFormatCode
    Public Property mmSource As GBPlatform.EnumGBMutiMediaEventCode
    Public Property IsRecEndFlag As Boolean
    Public Property IsRaised As Boolean
    Public Property ResendPosition As Integer
    Public Property RetryCount As Integer
    Public Property Tag As Object
    Private packs As New SortedList(Of Integer, Byte())

    ''' <summary>
    ''' A repeated number replaces the earlier bytes; data must hold a Byte array or the cast
    ''' throws.
    ''' </summary>
    Public Sub BathPhotoPack(ByVal no As Integer, ByVal data As Array)
        SyncLock packs
            packs(no) = CType(data, Byte())
        End SyncLock
    End Sub

    Public Function CheckRequireList() As List(Of Integer)
        Try
            SyncLock packs
                Dim l As New List(Of Integer)
                If packs.Count = 0 Then Return l
                ' Only gaps between the lowest and highest key count: packets 1, 2 and 5 give 3
                ' and 4, while numbers before the first or after the last are never reported.
                For i As Integer = packs.Keys(0) To packs.Keys(packs.Count - 1)
                    If Not packs.ContainsKey(i) Then l.Add(i)
                Next
                Return l
            End SyncLock
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CheckRequireList")
        End Try
        Return Nothing
    End Function

    Public Function GetMaxPhotoNum() As Integer
        SyncLock packs
            ' -1 marks an empty collection.
            If packs.Count = 0 Then Return -1
            Return packs.Keys(packs.Count - 1)
        End SyncLock
    End Function

    Public Function GetPhotoData() As Byte()
        SyncLock packs
            Dim l As New List(Of Byte)
            For Each p In packs.Values
                l.AddRange(p)
            Next
            Return l.ToArray
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock packs
            packs.Clear()
        End SyncLock
        Tag = Nothing
    End Sub
End Class
