''' <summary>
''' Shared helpers for parsing and formatting values, splitting byte buffers, looking up vehicles,
''' building and reading a group/vehicle TreeView, and reading nullable database fields.
''' GroupTreeNew tags each vehicle node with GetCheckedNodeTypeStr(vehicle). GetCheckedTreeNode then
''' collects only checked nodes whose Tag equals the string for the requested type, so untagged
''' group nodes are never returned. The is…DbNull readers build on GetDbValue and turn DBNull into a
''' zero-like default.
''' </summary>
Public Module ModuleFuctions

    ''' <summary>
    ''' Parses with the invariant culture, so "1.5" gives 1.5 on any machine. Nothing, blank or
    ''' unparseable text such as "1,5" gives 0.
    ''' </summary>
    Public Function ConvertStringToDouble(ByVal s As String) As Double
        Dim r As Double = 0
        If s IsNot Nothing AndAlso Double.TryParse(s.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, r) Then Return r
        Return 0
    End Function

    ''' <summary>
    ''' Hours are neither padded nor wrapped: 3725 gives "1:02:05", 90000 gives "25:00:00", and −90
    ''' gives "-0:01:30".
    ''' </summary>
    Public Function ConvertSecondToHourStr(ByVal seconds As Long) As String
        Dim sign As String = If(seconds < 0, "-", "")
        seconds = Math.Abs(seconds)
        Return String.Format("{0}{1}:{2:d2}:{3:d2}", sign, seconds \ 3600, (seconds Mod 3600) \ 60, seconds Mod 60)
    End Function

    ''' <summary>
    ''' The length must match exactly, and with isNumberic every character must pass Char.IsDigit,
    ''' so an empty id with tidLen 0 passes.
    ''' </summary>
    Public Function ISValideTerminalID(ByVal tid As String, ByVal tidLen As Integer, ByVal isNumberic As Boolean) As Boolean
        If tid Is Nothing OrElse tid.Length <> tidLen Then Return False
        If isNumberic Then Return tid.All(Function(c) Char.IsDigit(c))
        Return True
    End Function

    ''' <summary>
    ''' Ten bytes with blockSize 4 give blocks of 4, 4 and 2 bytes, each in a new array, and empty
    ''' data gives an empty list.
    ''' </summary>
    Public Function SplitArrayToBlocks(ByVal data() As Byte, ByVal blockSize As Integer) As ArrayList
        Dim r As New ArrayList
        If data Is Nothing OrElse blockSize <= 0 Then Return r
        For i As Integer = 0 To data.Length - 1 Step blockSize
            Dim b(Math.Min(blockSize, data.Length - i) - 1) As Byte
            Array.Copy(data, i, b, 0, b.Length)
            r.Add(b)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Matches VehicleNO across the table's values, ignoring keys and any entries that are not
    ''' ClassVehicleInfo, and returns the first hit in the Hashtable's own enumeration order.
    ''' </summary>
    Public Function GetVehicleInfoByVno(ByVal vno As String, ByVal vehicleInfoHash As Hashtable) As ClassVehicleInfo
        If vno Is Nothing OrElse vehicleInfoHash Is Nothing Then Return Nothing
        For Each v As Object In vehicleInfoHash.Values
            Dim vi As ClassVehicleInfo = TryCast(v, ClassVehicleInfo)
            If vi IsNot Nothing AndAlso vi.VehicleNO = vno Then Return vi
        Next
        Return Nothing
    End Function

    Public Function GetCheckedNodeTypeStr(ByVal nodeType As EnumCheckedNodeType) As String
        Return nodeType.ToString
    End Function

    Public Sub GroupTreeNew(ByVal tv As TreeView, ByVal frm As Form, ByVal groupList As List(Of ClassGroup), ByVal vehicleList As List(Of ClassVehicleInfo))
        Try
            tv.BeginUpdate()
            tv.Nodes.Clear()
            ' Nested loop over groups and vehicles, so a vehicle whose GroupID matches no group
            ' gets no node.
            For Each g As ClassGroup In groupList
                Dim gNode As TreeNode = tv.Nodes.Add(CStr(g.GroupID), g.GroupName)
                For Each v As ClassVehicleInfo In vehicleList
                    If v.GroupID = g.GroupID Then
                        ' The node key is the terminal id, which GetCheckedTreeNode later returns
                        ' as NodeName.
                        gNode.Nodes.Add(v.TId, v.VehicleNO).Tag = GetCheckedNodeTypeStr(EnumCheckedNodeType.vehicle)
                    End If
                Next
            Next
            tv.EndUpdate()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GroupTreeNew")
        End Try
    End Sub

    Public Sub TreeViewAfterCheck(ByVal nodes As TreeNodeCollection, ByVal state As Boolean)
        For Each n As TreeNode In nodes
            ' Nodes already in the wanted state are left alone, and the recursion reaches every
            ' descendant.
            If n.Checked <> state Then n.Checked = state
            TreeViewAfterCheck(n.Nodes, state)
        Next
    End Sub

    Public Sub TreeViewAfterCheck(ByVal node As TreeNode)
        TreeViewAfterCheck(node.Nodes, node.Checked)
    End Sub

    Public Function GetCheckedTreeNode(ByVal tv As TreeView, ByVal nodeType As EnumCheckedNodeType) As List(Of ClassCheckedNode)
        Dim r As New List(Of ClassCheckedNode)
        AddCheckedTreeNode(tv.Nodes, GetCheckedNodeTypeStr(nodeType), r)
        Return r
    End Function

    Private Sub AddCheckedTreeNode(ByVal nodes As TreeNodeCollection, ByVal tag As String, ByVal r As List(Of ClassCheckedNode))
        For Each n As TreeNode In nodes
            ' String.Equals(Object) returns False for a Nothing or non-string Tag, so untagged
            ' nodes are skipped. The walk is depth-first, visiting parents before children.
            If n.Checked AndAlso tag.Equals(n.Tag) Then r.Add(New ClassCheckedNode With {.NodeName = n.Name, .NodeText = n.Text})
            AddCheckedTreeNode(n.Nodes, tag, r)
        Next
    End Sub

    Public Function GetVSNByVNo(ByVal vno As String, ByVal vehicleList As List(Of ClassVehicleInfo)) As Integer
        For Each v As ClassVehicleInfo In vehicleList
            ' The first match wins, and -1 means no vehicle has that number.
            If v.VehicleNO = vno Then Return v.Vsn
        Next
        Return -1
    End Function

    Public Function FindTreeNodeByKeys(ByVal nodes As TreeNodeCollection, ByVal key As String) As TreeNode
        For Each n As TreeNode In nodes
            ' Case-sensitive substring match on Text, visiting parents before children, so an
            ' empty key returns the first node.
            If n.Text.Contains(key) Then Return n
            Dim f As TreeNode = FindTreeNodeByKeys(n.Nodes, key)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    Public Function isSingleDbNull(ByVal record As Object, ByVal name As String) As Single
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return 0
        Return CSng(v)
    End Function

    Public Function isByteDbNull(ByVal record As Object, ByVal name As String) As Byte
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return 0
        Return CByte(v)
    End Function

    Public Function isUshortDbNull(ByVal record As Object, ByVal name As String) As UShort
        Dim v As Object = GetDbValue(record, name)
        If v Is Nothing Then Return 0
        Return CUShort(v)
    End Function

    Public Function isDateDbNull(ByVal record As Object, ByVal name As String) As Date
        Dim v As Object = GetDbValue(record, name)
        ' Nothing for a Date is its default value, Date.MinValue.
        If v Is Nothing Then Return Nothing
        Return CDate(v)
    End Function

    Public Function isStrDbNullReturnEmpty(ByVal record As Object, ByVal name As String) As String
        Return isStrDbNull(record, name)
    End Function
End Module
