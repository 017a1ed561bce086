' Holds outgoing voice command packets so they can be resent until acknowledged or expired, keyed
' by the pair of terminal id and command byte. Add stores a packet and starts a 2-second timer.
' Each tick resends every entry younger than the age limit over its own connection and drops older
' ones. Remove is called when a reply arrives, and it stops the timer once the cache is empty.
' Every read and write of the table goes through its SyncRoot, because the timer's Elapsed handler
' runs on a thread-pool thread while callers add and remove from other threads.
Namespace Voice

    ''' <summary>
    ''' 待发送缓存
    ''' </summary>
    <Serializable()> _
    Public Class ClassTaxiVoiceSendCache
#Region "定义变量"
        ''' <summary>
        ''' 发送缓存
        ''' key -- tid 
        ''' </summary>
        Private sendCache As Hashtable
        ''' <summary>
        ''' 是否写日志
        ''' </summary>
        Private isWriteLog As Boolean

#End Region

#Region "我的方法"
        ''' <summary>
        ''' The Integer count is converted to a String on return, because the declared return type
        ''' is String.
        ''' </summary>
        Public Function GetCount() As String
            Return sendCache.Count
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            ' Entries are appended back to back with no separator, in the Hashtable's enumeration
            ' order.
            SyncLock sendCache.SyncRoot
                For Each item As ClassTaxiVoiceSendCacheBase In sendCache.Values
                    sb.Append(item.ToString)
                Next
            End SyncLock
            Return sb.ToString
        End Function

        ''' <summary>
        ''' 得相一个还没有发送的缓存
        ''' </summary>
        Public Function GetHeadCache() As ClassTaxiVoiceSendCacheBase
            Try
                ' The count is read outside the lock. If another thread empties the table before
                ' the lock is taken, the loop body never runs and Nothing is returned.
                If sendCache.Count > 0 Then
                    SyncLock sendCache.SyncRoot
                        ' Returns whichever value the Hashtable enumerates first. This is not
                        ' insertion order, so "head" means an arbitrary pending entry.
                        For Each item As ClassTaxiVoiceSendCacheBase In sendCache.Values
                            Return item
                        Next
                    End SyncLock
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceSendCache_GetHeadCache")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' 添加
        ''' </summary>
        Public Sub Add(ByVal sendBytes As Byte(), ByVal cmd As EnumVoiceCmd, ByVal tid As String, ByVal itcp As TITCP, ByVal callID As UInt16)
            Try
                With sendCache
                    ' The command converts to a Byte for the key. KeyValuePair is a structure, so
                    ' two keys with the same tid and command compare equal by value, and a freshly
                    ' built key in Remove or GetBySerialNo finds this entry.
                    Dim key As New KeyValuePair(Of String, Byte)(tid, cmd)
                    ' A repeat Add for a pair that is already pending is ignored. The original
                    ' bytes and SendTime are kept, so the repeat does not extend the entry's
                    ' lifetime.
                    If Not .ContainsKey(key) Then
                        Dim sendVoice As New ClassTaxiVoiceSendCacheBase
                        sendVoice.MsgID = cmd
                        sendVoice.SendBytes = sendBytes
                        sendVoice.SendTime = Now
                        sendVoice.Tid = tid
                        sendVoice.Itcp = itcp
                        sendVoice.callID = callID
                        .Add(key, sendVoice)
                    End If
                End With
                ' Starting an already running timer leaves it running. Ticks therefore follow the
                ' first start, not each Add.
                checkTimer.Start()
                If isWriteLog Then
                    My.Application.Log.WriteEntry(String.Format("添加数据缓存,给{0},msgID:{1},data:{2},callID:{3}", tid, [Enum].GetName(GetType(EnumVoiceCmd), cmd), BitConverter.ToString(sendBytes), callID))
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassVoiceSendCache_Add")
            End Try
        End Sub

        ''' <summary>
        ''' 根据简单流水查询待发送流水
        ''' </summary>
        Public Function GetBySerialNo(ByVal key As KeyValuePair(Of String, Byte)) As ClassTaxiVoiceSendCacheBase
            ' Expects a key built from the same tid and command byte that Add used. Without a
            ' matching key it returns Nothing.
            If sendCache.ContainsKey(key) Then
                Return DirectCast(sendCache.Item(key), ClassTaxiVoiceSendCacheBase)
            Else
                Return Nothing
            End If
        End Function

        Public Function Remove(ByVal cmd As EnumVoiceCmd, ByVal simCard As String) As Boolean
            ' Builds the same value-equal key that Add used, so a reply for the same terminal and
            ' command clears the pending entry.
            Dim cacheKey As New KeyValuePair(Of String, Byte)(simCard, cmd)
            SyncLock sendCache.SyncRoot
            If sendCache.ContainsKey(cacheKey) Then
                Dim removedItem As ClassTaxiVoiceSendCacheBase = sendCache.Item(cacheKey)
                sendCache.Remove(cacheKey)
                ' Stopping the timer only when the last entry leaves means an empty cache does no
                ' periodic work. Add starts it again.
                If sendCache.Count = 0 Then
                    checkTimer.Stop()
                    If isWriteLog Then
                        My.Application.Log.WriteEntry("停止循环检查,callID:" & removedItem.callID)
                    End If
                    ' Both branches return True. A False result only means no pending entry
                    ' matched the pair.
                    Return True
                Else
                    Return True
                End If

            Else
                If isWriteLog Then
                    My.Application.Log.WriteEntry(String.Format("没有得到流水 ---simCard:{0}, serialNo:{1}, msgId:{2},msgName:{3}", simCard, 0, cmd, [Enum].GetName(GetType(EnumVoiceCmd), cmd)))
                End If
                Return False
            End If
            End SyncLock
        End Function

#End Region
#Region "实现"
        Sub New(ByVal isWrite As Boolean)
            ' The Synchronized wrapper guards single calls. Multi-step sequences such as
            ' ContainsKey followed by Remove also take SyncRoot.
            sendCache = Hashtable.Synchronized(New Hashtable)
            ' The timer is created but not started. The first Add starts it.
            checkTimer = New Timers.Timer
            With checkTimer
                .Interval = 2 * 1000
            End With
            isWriteLog = isWrite
        End Sub

        ''' <summary>
        ''' WithEvents links this field to checkTimer_Elapsed. Elapsed is raised on a thread-pool
        ''' thread, which is why the handler locks the table.
        ''' </summary>
        Private WithEvents checkTimer As Timers.Timer


        Private Sub checkTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles checkTimer.Elapsed
            Try
                Dim tempCache As Hashtable = Hashtable.Synchronized(New Hashtable)
                SyncLock sendCache.SyncRoot
                    ' tempCache now refers to the same table as sendCache, so the enumeration
                    ' below walks the live cache while the lock is held.
                    tempCache = sendCache
                    Dim enumerator As IEnumerator = tempCache.GetEnumerator
                    ' Expired entries are collected here and removed after the loop, because
                    ' removing from a Hashtable while enumerating it invalidates the enumerator.
                    Dim removeList As New List(Of ClassTaxiVoiceSendCacheBase)
                    While enumerator.MoveNext
                        If Not enumerator.Current Is Nothing Then
                            Dim item As DictionaryEntry = enumerator.Current
                            Dim sendVoice As ClassTaxiVoiceSendCacheBase = item.Value
                            ' An entry is resent on each tick while it is at most 6 whole seconds
                            ' old. With a 2-second interval that gives about three resends.
                            ' Example: added at 0 s, resent near 2, 4 and 6 s, then dropped on the
                            ' tick near 8 s.
                            If DateDiff(DateInterval.Second, sendVoice.SendTime, Now) > 6 Then
                                removeList.Add(sendVoice)
                                If isWriteLog Then
                                    My.Application.Log.WriteEntry(String.Format("移去数据缓存,给{0},msgID:{1},data:{2}", sendVoice.Tid, [Enum].GetName(GetType(EnumVoiceCmd), sendVoice.MsgID), BitConverter.ToString(sendVoice.SendBytes)))
                                End If
                            Else
                                ' When there is no connection or it is disconnected, the resend is
                                ' skipped, but the entry still ages out on a later tick.
                                If Not sendVoice.Itcp Is Nothing Then
                                    If sendVoice.Itcp.Connected Then
                                        sendVoice.Itcp.Send(sendVoice.SendBytes)
                                        If isWriteLog Then
                                            My.Application.Log.WriteEntry(String.Format("重发数据给{0},msgID:{1},data:{2}", sendVoice.Tid, [Enum].GetName(GetType(EnumVoiceCmd), sendVoice.MsgID), BitConverter.ToString(sendVoice.SendBytes)))
                                        End If
                                    Else
                                    End If
                                Else

                                End If
                            End If
                        End If
                    End While

                    'REMOVE
                    For Each removeItem As ClassTaxiVoiceSendCacheBase In removeList
                        ' Rebuilds the key from the stored Tid and MsgID, which gives the same
                        ' pair Add used, so the matching entry is removed.
                        sendCache.Remove(New KeyValuePair(Of String, Byte)(removeItem.Tid, removeItem.MsgID))
                    Next

                End SyncLock


            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGbSendBytes_checkTimer_Elapsed")
            End Try
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' 待发送缓存
    ''' </summary>
    <Serializable()> _
    Public Class ClassTaxiVoiceSendCacheBase

        ''' <summary>
        ''' 调度ID
        ''' </summary>
        Private callIDValue As UInt16

        ''' <summary>
        ''' Lists each field for log output. SendBytes is expected to be non-null, because
        ''' BitConverter.ToString is called on it.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Return String.Format("msgId:{0},ba:{1},st:{2},tid:{3},callID:{4}", .MsgID, BitConverter.ToString(.SendBytes), .SendTime, Tid, callID)
            End With
        End Function


        ''' <summary>
        ''' In this code callID is only carried along for logging when entries are added and when
        ''' the timer stops.
        ''' </summary>
        Public Property callID() As UInt16
            Get
                Return callIDValue
            End Get
            Set(ByVal value As UInt16)
                callIDValue = value
            End Set
        End Property
        ''' <summary>
        ''' 发送的字节
        ''' </summary>
        Private sendBytesValue As Byte()

        ''' <summary>
        ''' The exact packet resent on each timer tick. It is stored as given, with no copy taken
        ''' here.
        ''' </summary>
        Public Property SendBytes() As Byte()
            Get
                Return sendBytesValue
            End Get
            Set(ByVal value As Byte())
                sendBytesValue = value
            End Set
        End Property

        ''' <summary>
        ''' 给哪台分机发
        ''' </summary>
        Private tidValue As String

        Public Property Tid() As String
            Get
                Return tidValue
            End Get
            Set(ByVal value As String)
                tidValue = value
            End Set
        End Property

        ''' <summary>
        ''' 发送时间
        ''' </summary>
        Private sendTimeValue As Date = Now

        ''' <summary>
        ''' Defaults to the construction time. Add overwrites it with Now, and the timer measures an
        ''' entry's age from it.
        ''' </summary>
        Public Property SendTime() As Date
            Get
                Return sendTimeValue
            End Get
            Set(ByVal value As Date)
                sendTimeValue = value
            End Set
        End Property

        ''' <summary>
        ''' 主体id
        ''' </summary>
        Private msgIdValue As EnumVoiceCmd

        Public Property MsgID() As EnumVoiceCmd
            Get
                Return msgIdValue
            End Get
            Set(ByVal value As EnumVoiceCmd)
                msgIdValue = value
            End Set
        End Property


        ''' <summary>
        ''' 分机通讯类
        ''' </summary>
        Private itcpValue As TITCP

        ''' <summary>
        ''' The connection used for resends. It may be Nothing, and the timer then skips sending for
        ''' this entry.
        ''' </summary>
        Public Property Itcp() As TITCP
            Get
                Return itcpValue
            End Get
            Set(ByVal value As TITCP)
                itcpValue = value
            End Set
        End Property

    End Class

End Namespace
