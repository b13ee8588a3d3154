' Builds the filter popup for one dimension: a title row with the dimension caption and a close
' image, a TreeView of its members, and OK and Cancel buttons. Every handler is wired to the
' owning ePivotTableControl, which also receives TreeNodePopulate for nodes marked
' PopulateOnDemand. CreateTreeNodes adds a single level of nodes. CreateLoadedTreeNodes builds the
' initial tree from the members already loaded and, with InitCheckBox, checks the current filter
' members.
Imports System.Web.UI.WebControls

Friend NotInheritable Class FilterTree

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Private _Dimension As Dimension
    Private _MemberTree As MemberCollection
    ''' <summary>
    ''' Chooses between checking nodes from the dimension's filter members and copying each new
    ''' node's parent check state.
    ''' </summary>
    Private _InitCheckBox As Boolean


    Public Sub New(ByRef objept As SysaLio.Pivot.ePivotTableControl, ByRef objDimension As Dimension, ByRef MemberTree As MemberCollection, ByVal InitCheckBox As Boolean)
        MyBase.New()
        Me._ept = objept
        Me._Dimension = objDimension
        Me._MemberTree = MemberTree
        Me._InitCheckBox = InitCheckBox
    End Sub

    '------------------------------------------------------------------
    ' 绘制树节点()
    '------------------------------------------------------------------
    Public Sub CreateTreeNodes(ByRef nodes As TreeNodeCollection, ByRef mems As MemberCollection)
        Dim objNode As TreeNode
        Dim objMem As Member

        For Each objMem In mems
            objNode = New TreeNode
            objNode.Text = objMem.Caption
            objNode.Value = objMem.ID
            ' Members with dimension children are marked for on-demand population, so the TreeView
            ' raises TreeNodePopulate when they are expanded.
            If objMem.HasDimensionChild Then objNode.PopulateOnDemand = True
            nodes.Add(objNode)

            ' Without InitCheckBox, a node takes its parent node's check state. Parent is only
            ' known after nodes.Add, and it is Nothing for top-level nodes.
            If Not Me._InitCheckBox Then
                If objNode.Parent IsNot Nothing Then objNode.Checked = objNode.Parent.Checked
            End If
        Next

    End Sub

    Public Function ToTable() As Table
        Dim objTable As New Table
        Dim objCell As TableCell
        Dim pan As New Panel
        Dim tv As New TreeView
        Dim ibClose As New ImageButton
        Dim btnOK As New Button
        Dim btnCancel As New Button

        ' --标题: the dimension's caption and the close image
        objCell = New TableCell
        objCell.CssClass = Me._ept.FilterTreeTitleCssClass
        objCell.Controls.Add(New System.Web.UI.LiteralControl(Me._Dimension.Caption))
        ibClose.ImageUrl = Me._ept.PivotTable.CloseImageURL
        ' The close image and the Cancel button share the same handler.
        AddHandler ibClose.Click, AddressOf Me._ept.btnCancel_Click
        objCell.Controls.Add(ibClose)
        objTable.Rows.Add(New TableRow)
        objTable.Rows(0).Cells.Add(objCell)

        ' --成员树
        tv.CssClass = Me._ept.FilterTreeControlCssClass
        ' Check boxes are shown only when the dimension is not single-select.
        If Not Me._Dimension.SingleSelect Then tv.ShowCheckBoxes = TreeNodeTypes.All
        ' The client script gives a checked node's loaded children the same state.
        tv.Attributes("onclick") = "FilterTreeClick(event);"
        AddHandler tv.Load, AddressOf Me._ept.TreeView_Load
        AddHandler tv.TreeNodePopulate, AddressOf Me._ept.TreeView_TreeNodePopulate
        AddHandler tv.SelectedNodeChanged, AddressOf Me._ept.TreeView_SelectedNodeChanged
        Me.CreateLoadedTreeNodes(tv.Nodes, Me._MemberTree)
        pan.CssClass = Me._ept.FilterTreePanCssClass
        pan.Controls.Add(tv)
        objCell = New TableCell
        objCell.CssClass = Me._ept.FilterTreePanParentCssClass
        objCell.Controls.Add(pan)
        objTable.Rows.Add(New TableRow)
        ' Rows are addressed by the fixed indexes 0, 1 and 2, so these three blocks must stay in
        ' this order.
        objTable.Rows(1).Cells.Add(objCell)

        ' --按钮
        btnOK.Text = Me._ept.PivotTable.OKButtonCaption
        AddHandler btnOK.Click, AddressOf Me._ept.btnOK_Click
        btnCancel.Text = Me._ept.PivotTable.CancelButtonCaption
        AddHandler btnCancel.Click, AddressOf Me._ept.btnCancel_Click
        objCell = New TableCell
        objCell.Controls.Add(btnOK)
        objCell.Controls.Add(btnCancel)
        objTable.Rows.Add(New TableRow)
        objTable.Rows(2).Cells.Add(objCell)

        Return objTable
    End Function

    ''' <summary>
    ''' CreateTreeNodes for one level, then on into the members whose children are already loaded
    ''' (GetFilterTree loads the ancestors of the filter members). With InitCheckBox, the nodes of
    ''' the current filter members are checked and shown.
    ''' </summary>
    Private Sub CreateLoadedTreeNodes(ByRef nodes As TreeNodeCollection, ByRef mems As MemberCollection)
        Me.CreateTreeNodes(nodes, mems)
        ' The collection starts empty and CreateTreeNodes adds one node per member in order, so
        ' nodes(i) matches mems(i).
        For i As Integer = 0 To mems.Count - 1
            If Me._InitCheckBox AndAlso Me._Dimension.FilterMembers.FindByUniqueName(mems(i).UniqueName) IsNot Nothing Then
                nodes(i).Checked = True
                mdlTreeView.VisibleNode(nodes(i))
            End If
            If mems(i).Children.Count > 0 Then
                ' Children that are already loaded are added now, and on-demand population is
                ' switched off for this node.
                nodes(i).PopulateOnDemand = False
                Me.CreateLoadedTreeNodes(nodes(i).ChildNodes, mems(i).Children)
            End If
        Next
    End Sub

End Class
