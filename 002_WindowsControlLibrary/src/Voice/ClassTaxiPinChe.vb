' Tracks carpool records per terminal in two synchronized hashtables: pinCheHash maps a terminal
' ID to its ClassTaxiPinChe, and pinCheHashByZone maps a zone index to a list of terminal IDs.
' Add, Remove and UpdatePersonCount change both tables together so each zone list matches the
' zoneIndex of the records. Zone queries read a zone list, then look up each record in pinCheHash.
' SaveHash and ReadHash write and reload both tables through two files. Exceptions are logged as
' Critical and swallowed, so callers get no error signal.
Option Explicit On
Imports System.IO
Imports System.Collections.Generic

Namespace Voice

    ''' <summary>
    ''' 将拼车信息保存到hashtable里，保存到mem文件
    ''' 添加，移除，浏览的方法
    ''' </summary>
    Public Class ClassTaxiPinCheManager

        ''' <summary>
        ''' The Synchronized wrapper locks each single call; the lookup-then-change sequences in the
        ''' methods below take no lock of their own.
        ''' </summary>
        Private pinCheHash As Hashtable = Hashtable.Synchronized(New Hashtable)
        Private pinCheMemFile As String = My.Application.Info.DirectoryPath & "\pinChemem.data"
        ''' <summary>
        ''' Reverse index of pinCheHash: zone index to the terminal IDs currently in that zone.
        ''' </summary>
        Private pinCheHashByZone As Hashtable = Hashtable.Synchronized(New Hashtable)
        Private pinCheZoneMemFile As String = My.Application.Info.DirectoryPath & "\pinCheZonemem.data"
        ''' <summary>
        ''' FileMode.Create overwrites both files on each save.
        ''' </summary>
        Public Sub SaveHash()
            ModulePublicFunction.SaveMemFileFromHashtable(pinCheMemFile, pinCheHash, "ClassTaxiPinCheManager_ pinCheHash", FileMode.Create)
            ModulePublicFunction.SaveMemFileFromHashtable(pinCheZoneMemFile, pinCheHashByZone, "ClassTaxiPinCheManager_ pinCheHashByZone", FileMode.Create)
        End Sub
        ''' <summary>
        ''' Each table is replaced only when its reader returns a table; a Nothing result keeps that
        ''' in-memory table as it was.
        ''' </summary>
        Public Sub ReadHash()
            Dim neoHash As Hashtable = ModulePublicFunction.ReadMemFile2Hashtable(pinCheMemFile)
            If neoHash IsNot Nothing Then
                pinCheHash = neoHash
            End If
            neoHash = ModulePublicFunction.ReadMemFile2Hashtable(pinCheZoneMemFile)
            If neoHash IsNot Nothing Then
                pinCheHashByZone = neoHash
            End If
        End Sub
        ''' <summary>
        ''' Inserts or replaces a record by terminalID. Hashtable.Item returns Nothing for an absent
        ''' key, so tmpPc tells a new terminal from an existing one.
        ''' </summary>
        Public Sub Add(ByVal pc As ClassTaxiPinChe)
            Try

                Dim tmpPc As ClassTaxiPinChe = pinCheHash.Item(pc.terminalID)
                If tmpPc IsNot Nothing Then
                    ' Removed first because Hashtable.Add throws on an existing key.
                    pinCheHash.Remove(pc.terminalID)
                    pinCheHash.Add(pc.terminalID, pc)
                    Dim oldList As List(Of String) = pinCheHashByZone.Item(tmpPc.zoneIndex)
                    ' The old zone entry is dropped only when the zone changed. For example,
                    ' terminal T1 moving from zone 2 to zone 5 leaves zone 2's list here and joins
                    ' zone 5's list below.
                    If oldList IsNot Nothing AndAlso tmpPc.zoneIndex <> pc.zoneIndex Then oldList.Remove(pc.terminalID)
                Else
                    pinCheHash.Add(pc.terminalID, pc)
                End If

                ' Zone lists are created on first use and stored by reference, so a later list.Add
                ' changes the table entry without reassigning it.
                Dim list As List(Of String) = pinCheHashByZone.Item(pc.zoneIndex)
                If list Is Nothing Then
                    list = New List(Of String)
                    list.Add(pc.terminalID)
                    pinCheHashByZone.Add(pc.zoneIndex, list)
                Else
                    If Not list.Contains(pc.terminalID) Then
                        list.Add(pc.terminalID)
                    End If
                End If

            Catch ex As Exception
                ' A Nothing pc or Nothing terminalID throws inside the Try and ends up here.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiPinCheManager_ add")
            End Try
        End Sub

        ''' <summary>
        ''' An unknown tid does nothing. The zone list is found through the stored record's
        ''' zoneIndex.
        ''' </summary>
        Public Sub Remove(ByVal tid As String)
            Try
                Dim pc As ClassTaxiPinChe = pinCheHash.Item(tid)
                If pc IsNot Nothing Then


                    pinCheHash.Remove(tid)
                    Dim list As List(Of String) = pinCheHashByZone.Item(pc.zoneIndex)
                    If list IsNot Nothing Then
                        If list.Contains(tid) Then
                            list.Remove(tid)
                            pinCheHashByZone.Item(pc.zoneIndex) = list
                        End If

                    End If

                End If


            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiPinCheManager_ Remove")
            End Try
        End Sub

        ''' <summary>
        ''' Counts records, not zone list entries.
        ''' </summary>
        Public Function GetPinCheCount() As Integer
            Return pinCheHash.Count
        End Function

        ''' <summary>
        ''' Returns the record or Nothing, not a Boolean.
        ''' </summary>
        Public Function IsContains(ByVal tid As String) As ClassTaxiPinChe
            Return pinCheHash.Item(tid)
        End Function
        ''' <summary>
        ''' Returns the zone's terminals with fewer than 4 persons. For example, a zone list {A, B}
        ''' with counts 2 and 4 gives {A}. IDs without a record are skipped, and an unknown zone
        ''' returns Nothing rather than an empty list.
        ''' </summary>
        Public Function GetZoneTidListOnlyStandby(ByVal zoneIndex As Integer) As List(Of String)
            Try
                Dim ls As List(Of String) = pinCheHashByZone.Item(zoneIndex)
                If ls IsNot Nothing Then
                    Dim result As New List(Of String)
                    For Each t As String In ls
                        Dim dst As ClassTaxiPinChe = pinCheHash.Item(t)
                        If dst IsNot Nothing AndAlso dst.personCount < 4 Then
                            result.Add(t)
                        End If
                    Next
                    Return result
                Else
                    Return ls
                End If
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiPinCheManager_ GetZoneTidListOnlyStandby")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Joins all zone lists into one new list, in hashtable enumeration order.
        ''' </summary>
        Public Function GetZoneTidList() As List(Of String)
            Try
                Dim rv As New List(Of String)

                For Each ls As List(Of String) In pinCheHashByZone.Values
                    If ls IsNot Nothing Then
                        rv.AddRange(ls)
                    End If
                Next

                Return rv

            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiPinCheManager_ GetZoneTidList")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' An existing record gets only personCount and endTime changed; the lng, lat and zoneIndex
        ''' arguments are ignored for it. A new record is made only when zoneIndex is not -1. The
        ''' trace is written once at the end, so an exception logs only the exception.
        ''' </summary>
        Public Sub UpdatePersonCount(ByVal tid As String, ByVal pc As Integer, ByVal lng As Decimal, ByVal lat As Decimal, ByVal zoneIndex As Integer)
            Try
                Dim sb As New System.Text.StringBuilder


                sb.AppendLine(String.Format("更新状态:tid:{0},personCount:{1},zoneIndex:{2}", tid, pc, zoneIndex))

                Dim tmpPC As ClassTaxiPinChe = IsContains(tid)
                If tmpPC IsNot Nothing Then

                    sb.AppendLine("已包含，只更新数量")

                    tmpPC.personCount = pc
                    tmpPC.endTime = Now
                    ' tmpPC refers to the stored object, which is already changed; this stores the
                    ' same object again.
                    pinCheHash.Item(tid) = tmpPC
                Else

                    sb.AppendLine("不包含")

                    If zoneIndex <> -1 Then
                        sb.AppendLine("添加pinCheHash")
                        tmpPC = New ClassTaxiPinChe()
                        With tmpPC
                            .beginTime = Now
                            .endTime = Now
                            .lat = lat
                            .lng = lng
                            .personCount = pc
                            .terminalID = tid
                            .zoneIndex = zoneIndex
                        End With
                        ' The key was absent when IsContains checked it just above.
                        pinCheHash.Add(tid, tmpPC)
                        Dim list As List(Of String) = pinCheHashByZone.Item(tmpPC.zoneIndex)
                        If list Is Nothing Then
                            sb.AppendLine("添加pinCheHashByZone")
                            list = New List(Of String)
                            list.Add(tmpPC.terminalID)
                            pinCheHashByZone.Add(tmpPC.zoneIndex, list)
                        Else
                            If Not list.Contains(tmpPC.terminalID) Then
                                sb.AppendLine("添加pinCheHashByZone的list")
                                list.Add(tmpPC.terminalID)
                            Else
                                sb.AppendLine("不添加pinCheHashByZone的list")
                            End If
                        End If
                    Else
                        sb.AppendLine("zoneIndex为-1")
                    End If

                End If
                My.Application.Log.WriteEntry(sb.ToString)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTaxiPinCheManager_ UpdatePersonCount")
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Marked Serializable so instances can go through .NET runtime serialization.
    ''' </summary>
    <Serializable()>
    Public Class ClassTaxiPinChe
        ''' <summary>
        ''' New records start with 0 persons, an empty terminal ID and zone -1, and lat and lng stay
        ''' 0.
        ''' </summary>
        Public Sub New()

            With Me
                .beginTime = Now
                .endTime = Now
                .personCount = 0
                .terminalID = ""
                .zoneIndex = -1
            End With

        End Sub
        Public Overrides Function ToString() As String
            With Me
                Return String.Format("终端:{0}在区域{1}从{2}到{3}拼车，人数为{4},lng:{5},lat:{6}", .terminalID, .zoneIndex, .beginTime, .endTime, .personCount, .lng, .lat)
            End With
        End Function
        Public Property lat As Decimal
        Public Property lng As Decimal
        ''' <summary>
        ''' GetZoneTidListOnlyStandby compares this with 4.
        ''' </summary>
        Public Property personCount As Integer
        Public Property endTime As DateTime
        Public Property beginTime As DateTime
        ''' <summary>
        ''' Keys pinCheHashByZone, so changing it on a stored record without going through Add
        ''' leaves the zone lists out of step.
        ''' </summary>
        Public Property zoneIndex As Integer
        Public Property terminalID As String

    End Class

End Namespace
