' Loads a two-level menu definition from a UTF-8 text file into ClassWeiXinMenu objects, each of
' which holds its ClassWeiXinSubMenu entries, and indexes the sub-menus by menuKey for lookup.
' ReadFromFile must run before GetSubMenuByKey or GetMenusList return anything, and each call
' replaces the previous list. The first line of the file lists the menus, and each later line is
' one sub-menu parsed by FromCmdLine.
Imports System.Text

Public Class ClassWeiXinMenuManager
    Private menusList As New List(Of ClassWeiXinMenu)
    Private menuHashByKey As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Returns Nothing for an unknown key; the Hashtable's Object value is converted to
    ''' ClassWeiXinSubMenu on return.
    ''' </summary>
    Public Function GetSubMenuByKey(ByVal subMenuKey As String) As ClassWeiXinSubMenu
        Return menuHashByKey(subMenuKey)
    End Function
    ''' <summary>
    ''' Hands out the live list rather than a copy, so a later ReadFromFile clears and refills what
    ''' the caller holds.
    ''' </summary>
    Public Function GetMenusList() As List(Of ClassWeiXinMenu)
        Return menusList
    End Function
    Public Sub ReadFromFile(ByVal fileName As String)
        Try
            If (Not My.Computer.FileSystem.FileExists(fileName)) Then
                Return
            End If
            menusList.Clear()

            Dim fileText = My.Computer.FileSystem.ReadAllText(fileName, Encoding.UTF8)
            ' Splitting on CR and LF separately, with empty entries removed, handles both
            ' line-ending styles and drops blank lines, so a blank line never counts as a
            ' sub-menu.
            Dim lines As String() = fileText.Split(New String() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim lineIndex As Integer = 0
            ' The first line holds name and count pairs: "Home 2 News 1" gives Home with 2
            ' sub-menus and News with 1. The loop bound ignores a trailing name that has no count,
            ' and a count that is not numeric throws into the catch.
            Dim menusDetail() As String = lines(lineIndex).Split(New String() {ChrW(32)}, StringSplitOptions.RemoveEmptyEntries)
            Dim detailIndex As Integer = 0
            While (detailIndex < menusDetail.Length - 1)
                Dim onemenu As New ClassWeiXinMenu
                With onemenu
                    .menuName = menusDetail(detailIndex)
                    .subMenuCount = menusDetail(detailIndex + 1)
                End With
                menusList.Add(onemenu)
                detailIndex += 2
            End While

            lineIndex += 1
            Dim onesubmenuindex As Integer = 0
            While onesubmenuindex < menusList.Count
                Dim onesubmenuCount = menusList(onesubmenuindex).subMenuCount
                Dim submenuIndex As Integer = 0
                While submenuIndex < onesubmenuCount
                    Dim t = lines(lineIndex)
                    Dim onesubmenu As New ClassWeiXinSubMenu
                    Dim bret As Boolean = onesubmenu.FromCmdLine(t)
                    If bret Then
                        menusList(onesubmenuindex).subMenusList.Add(onesubmenu)
                    End If
                    submenuIndex += 1
                    lineIndex += 1
                End While
                onesubmenuindex += 1
            End While


            ' The key table is cleared and rebuilt only after parsing succeeds, so a failed read
            ' leaves the earlier keys in place even though menusList was already cleared. For
            ' duplicate keys, the first sub-menu in file order wins.
            menuHashByKey.Clear()
            For Each wxMenu In menusList
                For Each subMenu In wxMenu.subMenusList
                    If Not menuHashByKey.ContainsKey(subMenu.menuKey) Then
                        menuHashByKey.Add(subMenu.menuKey, subMenu)
                    End If
                Next
            Next
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassWeiXinMenuManager_ReadFromFile")
        End Try
    End Sub
End Class

Public Class ClassWeiXinMenu
    Public Property subMenusList As New List(Of ClassWeiXinSubMenu)
    Public Property menuName As String = ""
    Public Property subMenuCount As Integer
End Class
Public Class ClassWeiXinSubMenu
    Public Property description As String = ""
    Public Property title As String = ""
    Public Property picUrl As String = ""
    Public Property url As String = ""
    Public Property menuKey As String = ""
    Public Property menuName As String = ""
    ''' <summary>
    ''' Expects at least six space-separated fields in the order name, key, url, picUrl, title,
    ''' description, so no field can contain a space and fields beyond six are ignored. With fewer
    ''' fields it returns False and leaves the object unchanged.
    ''' </summary>
    Public Function FromCmdLine(cmdLine As String) As Boolean
        Dim sep As String() = New String() {ChrW(32)}
        Dim items() As String = cmdLine.Split(sep, StringSplitOptions.RemoveEmptyEntries)
        If items.Length < 6 Then
            Return False
        End If
        Dim i As Integer = 0
        With Me
            .menuName = items(i)
            i += 1
            .menuKey = items(i)
            i += 1
            .url = items(i)
            i += 1
            .picUrl = items(i)
            i += 1
            .title = items(i)
            i += 1
            .description = items(i)
        End With
        Return True
    End Function
End Class
