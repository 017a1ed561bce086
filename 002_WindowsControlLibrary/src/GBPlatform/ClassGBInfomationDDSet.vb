Namespace GBPlatform
''' <summary>
''' An information on-demand menu setting: a set type and a list of typed, named items, each name
''' carrying a two-byte length prefix.
''' </summary>
Public Class ClassGBInfomationDDSet

    Property SetType As EnumGBInformationDDSetType

    ''' <summary>
    ''' Count as read from the body by CmdGetInformationDDMenuSet. ToBytes writes the live list
    ''' count instead, and Add does not update this field.
    ''' </summary>
    Private _InformationListCount As Byte

    ReadOnly Property InformationListCount As Byte
        Get
            Return _InformationListCount
        End Get
    End Property

    Property informationList As New List(Of ClassGBInfomationDDSubItem)

    ''' <summary>
    ''' Layout is a type byte, an item-count byte, then each item's ToBytes output back to back. For
    ''' example, one item whose name encodes to 4 bytes gives 2 + 7 = 9 bytes.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim rb = New Byte(1) {}
        Try
            With Me
                Dim ts = 0
                ' Implicit narrowing to a byte. A list of more than 255 items throws on the next
                ' line, and the method yields Nothing.
                rb(ts) = .SetType
                ts += 1
                rb(ts) = .informationList.Count
                ts += 1
                For Each ess In .informationList
                    ' A sub-item that failed returns Nothing. Its Length then throws here, so the
                    ' whole result becomes Nothing.
                    Dim bytesq = ess.ToBytes
                    Array.Resize(rb, rb.Length + bytesq.Length)
                    Array.Copy(bytesq, 0, rb, ts, bytesq.Length)
                    ts += bytesq.Length
                Next

            End With
            Return rb
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfomationDDSet_ToBytes()")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the ToBytes layout and appends to informationList. Each sub-item advances ts by
    ''' reference, so the loop ends when the body is consumed, and any sub-item failure returns
    ''' False at once.
    ''' </summary>
    Public Function CmdGetInformationDDMenuSet(ByVal body() As Byte) As Boolean
        Try
            Dim ts As Integer = 0
            With Me
                .SetType = body(ts)
                ts += 1
                ' The count byte is stored but not used to bound the loop.
                ._InformationListCount = body(ts)
                ts += 1
                While ts < body.Length
                    Dim ctx As New ClassGBInfomationDDSubItem
                    Dim re = ctx.FromBytes(body, ts)
                    If Not re Then Return False
                    .informationList.Add(ctx)
                End While
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetCmdInformationDDMenuSet")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets the list-wide type on every call, so the last call's type applies to all items.
    ''' </summary>
    Public Sub Add(ByVal sETType As EnumGBInformationDDSetType, ByVal infoType As Byte, ByVal infoName As String)
        Dim q As ClassGBInfomationDDSubItem
        Try
            With Me
                .SetType = sETType
                q = New ClassGBInfomationDDSubItem
                With q
                    .InformaitonType = infoType
                    .InformationName = infoName
                End With
                .informationList.Add(q)
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfomationDDSet_Add")
        End Try
    End Sub
End Class

''' <summary>
''' One menu item: a type byte, a two-byte name length, then the name bytes.
''' </summary>
Public Class ClassGBInfomationDDSubItem

    Property InformaitonType As Byte

    Private _InformationNameLength As UInt16
    Private _InformationName As String

    ReadOnly Property InformationNameLength As UInt16
        Get
            Return _InformationNameLength
        End Get
    End Property
    Property InformationName As String
        Set(ByVal value As String)
            ' Caches the name's byte length at assignment. ToBytes relies on it to size the
            ' buffer.
            _InformationNameLength = ConvertStringToArray(value).Length
            _InformationName = value
        End Set
        Get
            Return _InformationName
        End Get
    End Property

    Public Function ToBytes() As Byte()
        Try
            With Me
                Dim ts = 0
                ' The buffer is 3 header bytes plus the cached name length.
                Dim bytes = New Byte(3 + InformationNameLength - 1) {}
                bytes(ts) = .InformaitonType
                ts += 1
                ' Only the first two bytes of the converted length are copied into the header.
                Dim len = ConvertShortToArray(.InformationNameLength)
                Array.Copy(len, 0, bytes, ts, 2)
                ts += 2
                Dim bytesc = ConvertStringToArray(.InformationName)
                Array.Copy(bytesc, 0, bytes, ts, bytesc.Length)
                ts += bytesc.Length
                Return bytes
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfomationDDSubItem_ToBytes")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads one item starting at i and leaves i just past it, so the caller can read the next item
    ''' from the same buffer. A length that runs past the end makes Array.Copy throw, and the method
    ''' returns False.
    ''' </summary>
    Public Function FromBytes(ByVal body() As Byte, ByRef i As Integer) As Boolean
        Try
            With Me
                .InformaitonType = body(i)
                i += 1
                Dim len = GetWordFromByte(body, i)
                i += 2
                Dim bytes = New Byte(len - 1) {}
                Array.Copy(body, i, bytes, 0, len)
                .InformationName = GetStringFromByteArray(bytes)
                i += bytes.Length
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInfomationDDSubItem_FromBytes")
        End Try
        Return False
    End Function
End Class

''' <summary>
''' Two-byte information on-demand record: an information type and a flag that cancels (0) or
''' requests (1).
''' </summary>
Public Class ClassGBInformationDB

    Property InformationType As Byte
    Property Flag As InformationDBFlag

    ''' <summary>
    ''' Reads only the first two bytes. A shorter body throws, and the method returns False.
    ''' </summary>
    Public Function FromBytes(ByVal body() As Byte) As Boolean
        Try
            With Me
                .InformationType = body(0)
                .Flag = body(1)
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInformationDB_FromBytes")
        End Try
        Return False
    End Function
    Public Function ToBytes() As Byte()
        Try
            Dim bytes = New Byte(1) {}
            bytes(0) = InformationType
            ' The enum narrows implicitly to the byte.
            bytes(1) = Flag
            Return bytes
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassInformationDB_ToBytes")
        End Try
        Return Nothing
    End Function
    Enum InformationDBFlag
        取消 = 0
        点播
    End Enum
End Class
End Namespace
