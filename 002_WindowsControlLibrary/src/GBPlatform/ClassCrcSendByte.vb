Namespace GBPlatform
    ''' <summary>
    ''' Bounded record of sent frames with their connection, message id and serial number. Every
    ''' member locks items, and that lock also guards the shared serial counter.
    ''' </summary>
    Public Class ClassCrcSendByte
        Private Class CrcItem
            Public SendBytes As Byte()
            Public ITcp As TITCP
            Public MsgId As EnumGBMsgDefine
            Public SerialNo As UShort
        End Class

        ''' <summary>
        ''' Upper bound on kept items. With capacity 0 or less, each added item is evicted as soon
        ''' as it is added.
        ''' </summary>
        Private ReadOnly capacity As Integer
        Private ReadOnly items As New List(Of CrcItem)
        Private serialNo As UShort = 0

        Public Sub New(ByVal capacity As Integer)
            Me.capacity = capacity
        End Sub

        Public Function GetSerialNo(ByVal body() As Byte, ByVal itcp As TITCP) As UShort
            SyncLock items
                ' Increments under the lock and wraps from 65535 to 1, so 0 is never issued: 65534
                ' gives 65535, then 1.
                serialNo = If(serialNo = UShort.MaxValue, 1US, CUShort(serialNo + 1))
                Return serialNo
            End SyncLock
        End Function

        Public Sub Add(ByVal sendBytes() As Byte, ByVal itcp As TITCP, ByVal msgId As EnumGBMsgDefine, ByVal serialNo As UShort)
            SyncLock items
                items.Add(New CrcItem With {.SendBytes = sendBytes, .ITcp = itcp, .MsgId = msgId, .SerialNo = serialNo})
                ' Evicts the oldest entry once the count exceeds capacity, so at most capacity
                ' items stay.
                If items.Count > capacity Then items.RemoveAt(0)
            End SyncLock
            ' Sends outside the lock so a slow socket does not block other callers. The item is
            ' recorded even when itcp is Nothing.
            If itcp IsNot Nothing Then itcp.Send(sendBytes)
        End Sub

        Public Sub Remove(ByVal serialNo As UShort)
            SyncLock items
                ' Removes every entry with this serial. After a wrap, two kept entries can share
                ' one serial.
                items.RemoveAll(Function(i) i.SerialNo = serialNo)
            End SyncLock
        End Sub

        Public Function GetCrcListCount() As Integer
            SyncLock items
                Return items.Count
            End SyncLock
        End Function
    End Class
End Namespace
