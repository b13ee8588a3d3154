Imports System.Web.UI.WebControls

''' <summary>
''' Builds a checkable tree of a dimension's members, used for filtering.
''' </summary>
Friend NotInheritable Class FilterTree

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Private _Dimension As Dimension
    Private _MemberTree As MemberCollection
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
            ' Value holds the member ID rather than the caption, so each node can be matched back
            ' to its member.
            objNode.Value = objMem.ID
            ' Children are not built here. ASP.NET raises TreeNodePopulate when the node is
            ' expanded.
            If objMem.HasDimensionChild Then objNode.PopulateOnDemand = True
            nodes.Add(objNode)

            If Me._InitCheckBox Then
            Else
                ' Without initial check state, a node copies its parent's check state, so children
                ' loaded on demand under a checked node start checked. Root nodes have no parent
                ' and keep the default.
                If objNode.Parent IsNot Nothing Then objNode.Checked = objNode.Parent.Checked
            End If
        Next

    End Sub

End Class
