' Collects channel mappings in a list and serializes them as a three-byte header of per-type
' counts, followed by each mapping's four-byte record in insertion order. The three totals are
' recomputed from the list on every read. Adding or clearing maps therefore changes both the
' header and the buffer size that ToBytes allocates.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBAVChnanelList

    Public ReadOnly Property avChannelTotal As Byte
        Get
            If Me.videoChannelMapList IsNot Nothing Then
                ' Counts the maps whose type is 音视频. The two totals below use the same filter with
                ' a different type, and each count is returned as a Byte.
                Dim l = (From cm In Me.videoChannelMapList Select cm Where cm.channelType = EnumGBVideoChannelType.音视频).ToList
                Return l.Count
            End If
        End Get
    End Property
    Public ReadOnly Property audioChannelTotal As Byte
        Get
            If Me.videoChannelMapList IsNot Nothing Then
                Dim l = (From cm In Me.videoChannelMapList Select cm Where cm.channelType = EnumGBVideoChannelType.音频).ToList
                Return l.Count
            End If

        End Get
    End Property

    Public ReadOnly Property videoChannelTotal As Byte
        Get

            If Me.videoChannelMapList IsNot Nothing Then
                Dim l = (From cm In Me.videoChannelMapList Select cm Where cm.channelType = EnumGBVideoChannelType.视频).ToList
                Return l.Count
            End If
        End Get
    End Property
    ''' <summary>
    ''' Created with the object. The shown code only adds to it and clears it, and never replaces
    ''' it.
    ''' </summary>
    Public ReadOnly Property videoChannelMapList As New List(Of ClassGBAVChannelMap)

    ''' <summary>
    ''' The Byte logical ID is stored into the enum-typed property without any range check.
    ''' </summary>
    Public Sub AddChannelMap(ByVal physicalChannelId As Byte, ByVal logicalChannelID As Byte, ByVal channelType As EnumGBVideoChannelType, ByVal isConnectPTZ As EnumGBIsConnect)
        Dim cm As New ClassGBAVChannelMap()
        With cm
            .channelType = channelType
            .physicalChannelID = physicalChannelId
            .logicChannelID = logicalChannelID
            .isConnectPTZ = isConnectPTZ
        End With
        Me.videoChannelMapList.Add(cm)

    End Sub
    Public Sub AddChannelMap(ByVal cm As ClassGBAVChannelMap)
        Me.videoChannelMapList.Add(cm)
    End Sub

    Public Sub ClearMapList()
        ' After clearing, all three totals are 0 and ToBytes returns three zero bytes.
        Me.videoChannelMapList.Clear()
    End Sub
    Public Function ToBytes() As Byte()
        ' Size is 3 header bytes plus 4 per counted map. For 2 音视频 maps and 1 视频 map that is 3 +
        ' 12 = 15 bytes, indices 0 to 14.
        Dim tb(3 + 4 * (Me.audioChannelTotal + Me.avChannelTotal + Me.videoChannelTotal) - 1) As Byte
        Dim k As Integer = 0

        tb(k) = Me.avChannelTotal
        k += 1
        tb(k) = Me.audioChannelTotal
        k += 1
        tb(k) = Me.videoChannelTotal
        k += 1
        ' Each record is copied at offset k, so the maps follow the header in the order they were
        ' added.
        For Each cm In Me.videoChannelMapList
            Dim temp() As Byte = cm.ToBytes()
            Array.Copy(temp, 0, tb, k, temp.Length)
            k += temp.Length
        Next
        Return tb
    End Function
End Class

End Namespace
