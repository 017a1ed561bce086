''' <summary>
''' A user control that shows groups and vehicles as a checkbox tree and reports the vehicles the
''' user picks to its host. The host must call SetGroupList before the control loads, because the
''' Load handler builds the tree once from those lists. Checking a node, or pressing OK, raises
''' UserSelectVehicle with the list that GetPositionTree builds. Selecting a single vehicle node
''' raises UserSelectChange instead, and typing in the search box jumps to a matching node.
''' </summary>
Public Class UserControlPosition
    ''' <summary>
    ''' Only GetPositionTree sets this, so it holds the size of the last list that method built.
    ''' </summary>
    Private checkedCount As Integer          '选中的折点数

    Private groupListValue As New List(Of ClassGroup)
    Private vehicleList As New List(Of ClassVehicleInfo)
    ''' <summary>
    ''' Both lists are stored by reference. Calling this after Load does not rebuild the tree, but
    ''' the new vehicle list is still used for later VSN lookups.
    ''' </summary>
    Public Sub SetGroupList(ByVal gl As List(Of ClassGroup), ByVal vl As List(Of ClassVehicleInfo))
        groupListValue = gl
        vehicleList = vl
    End Sub

    ''' <summary>
    ''' 用户选择车辆事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="plist"></param>
    ''' <remarks></remarks>
    Public Event UserSelectVehicle(ByVal sender As Object, ByVal plist As List(Of ClassPositionTree))

    ''' <summary>
    ''' 用户选择状态更改事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="plist"></param>
    ''' <remarks></remarks>
    Public Event UserSelectChange(ByVal sender As Object, ByVal plist As ClassPositionTree)


    Private Sub FrmPosition_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        TreeViewPosition.CheckBoxes = True
        ModuleFuctions.GroupTreeNew(TreeViewPosition, Me.ParentForm, groupListValue, vehicleList)
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        Try

            RaiseEvent UserSelectVehicle(sender, GetPositionTree)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ButtonOk_Click")
        End Try

    End Sub

 
    ''' <summary>
    ''' The value is boxed as Object and may be stale, because it is refreshed only when
    ''' GetPositionTree runs.
    ''' </summary>
    Public ReadOnly Property GetCheckedCount() As Object
        Get
            Return checkedCount
        End Get
    End Property

    Private Sub CheckBoxSelectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxSelectAll.CheckedChanged

        ' An Indeterminate state counts as checked, so both Checked and Indeterminate pass True
        ' and only Unchecked clears the whole tree.
        ModuleFuctions.TreeViewAfterCheck(TreeViewPosition.Nodes, CheckBoxSelectAll.CheckState <> Windows.Forms.CheckState.Unchecked)
    End Sub


    Private Sub TreeViewPosition_AfterCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewPosition.AfterCheck
        ModuleFuctions.TreeViewAfterCheck(e.Node)
        ' The full list is rebuilt and raised after every single node toggle.
        RaiseEvent UserSelectVehicle(sender, GetPositionTree)
    End Sub

    ''' <summary>
    ''' 获取选中的折点列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPositionTree() As List(Of ClassPositionTree)
        Dim pList As New List(Of ClassPositionTree)

        Try


            Dim retList As New List(Of ClassCheckedNode)
            retList = ModuleFuctions.GetCheckedTreeNode(TreeViewPosition, EnumCheckedNodeType.vehicle)
            For Each ccnode As ClassCheckedNode In retList
                Dim v As New ClassPositionTree

                With v
                    .Tid = ccnode.NodeName
                    .Vno = ccnode.NodeText
                    .Vsn = ModuleFuctions.GetVSNByVNo(.Vno, vehicleList)
                    ' A VSN of -1 means the vehicle number was not found in vehicleList, so that
                    ' node is left out. This is why the count can be lower than the number of
                    ' checked vehicle nodes.
                    If .Vsn <> -1 Then

                        pList.Add(v)
                    End If
                End With
            Next

            ' If an exception occurs, this line is skipped, so checkedCount keeps its old value
            ' and a partial list is returned.
            checkedCount = pList.Count
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetPositionTree")
        End Try

        Return pList
    End Function

    Private Sub TextBoxSearchVno_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxSearchVno.TextChanged
        Try


            With Me.TreeViewPosition
                ' This search runs on every keystroke. When nothing matches, the current selection
                ' stays as it is. A match sets SelectedNode, which fires AfterSelect below.
                Dim nodef As TreeNode = ModuleFuctions.FindTreeNodeByKeys(.Nodes, Trim(TextBoxSearchVno.Text))
                If nodef IsNot Nothing Then
                    .SelectedNode = nodef
                    .TopNode = nodef
                End If
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TextBoxSearchVno_TextChanged")
        End Try
    End Sub

    Private Sub TreeViewPosition_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewPosition.AfterSelect
        Try

            ' Only nodes tagged as vehicles are handled, so selecting a group node raises nothing.
            If e.Node.Tag = ModuleFuctions.GetCheckedNodeTypeStr(EnumCheckedNodeType.vehicle) Then
                Dim pt As New ClassPositionTree
                With pt
                    .Tid = e.Node.Name
                    .Vno = e.Node.Text
                    .Vsn = ModuleFuctions.GetVSNByVNo(.Vno, vehicleList)
                    If .Vsn <> -1 Then
                        RaiseEvent UserSelectChange(sender, pt)
                    End If
                End With
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "TreeViewPosition_AfterSelect")
        End Try
    End Sub

End Class
