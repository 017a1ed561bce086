Namespace GBPlatform
    ''' <summary>
    ''' Unbounded list of sent frames, matched by SimCard and serial and guarded by locking the
    ''' list. Insertion order is kept, so the head for a SIM is its oldest entry.
    ''' </summary>
    Public Class ClassGBsendCacheManager
        Private ReadOnly caches As New List(Of ClassGBSendCacheBase)

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Property Name As String

        ''' <summary>
        ''' Nothing stops duplicates: adding the same SimCard and serial twice keeps both entries,
        ''' and a later Remove deletes both.
        ''' </summary>
        Public Sub add(ByVal simCard As String, ByVal sendBytes() As Byte, ByVal serialNo As UShort, ByVal msgId As EnumGBMsgDefine)
            SyncLock caches
                caches.Add(New ClassGBSendCacheBase With {.SimCard = simCard, .SendBytes = sendBytes, .SerialNo = serialNo, .MsgId = msgId})
            End SyncLock
        End Sub

        Public Function GetHeadCache(ByVal simCard As String) As ClassGBSendCacheBase
            SyncLock caches
                ' Returns the oldest entry for the SIM, or Nothing when it has none.
                Return caches.Find(Function(c) c.SimCard = simCard)
            End SyncLock
        End Function

        Public Function GetBySimCardSerialNo(ByVal simCard As String, ByVal serialNo As UShort) As ClassGBSendCacheBase
            SyncLock caches
                ' Returns the first match in insertion order, or Nothing.
                Return caches.Find(Function(c) c.SimCard = simCard AndAlso c.SerialNo = serialNo)
            End SyncLock
        End Function

        Public Sub Remove(ByVal simCard As String, ByVal serialNo As UShort)
            SyncLock caches
                caches.RemoveAll(Function(c) c.SimCard = simCard AndAlso c.SerialNo = serialNo)
            End SyncLock
        End Sub

        Public Function GetCount() As Integer
            SyncLock caches
                Return caches.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes one line per entry as sim,msgId,serial,yyyy-MM-dd HH:mm:ss,hex. Each SendBytes
        ''' must be non-null here, because BitConverter.ToString rejects Nothing.
        ''' </summary>
        Public Function GetCmdsList() As String
            Dim sb As New Text.StringBuilder
            SyncLock caches
                For Each c As ClassGBSendCacheBase In caches
                    sb.AppendLine(String.Format("{0},{1},{2},{3:yyyy-MM-dd HH:mm:ss},{4}", c.SimCard, c.MsgId, c.SerialNo, c.CreateTime, BitConverter.ToString(c.SendBytes)))
                Next
            End SyncLock
            Return sb.ToString
        End Function
    End Class
End Namespace
