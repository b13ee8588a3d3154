' Recursive TreeView helpers: one collects the values of checked nodes, the other expands every
' ancestor of a node so it shows.
Imports System.Web.UI.WebControls

Friend Module mdlTreeView

    Public Function GetCheckedNodes(ByRef Nodes As TreeNodeCollection) As ArrayList
        Dim mList As New ArrayList
        ' A checked node contributes its own value and its children are not searched; only
        ' unchecked nodes are descended into.
        For Each tn As TreeNode In Nodes
            If tn.Checked = False Then
                mList.AddRange(GetCheckedNodes(tn.ChildNodes))
            Else
                mList.Add(tn.Value)
            End If
        Next
        Return mList
    End Function

    Public Sub VisibleNode(ByRef node As TreeNode)
        Dim pNode As TreeNode = node.Parent
        Do While Not pNode Is Nothing
            pNode.Expanded = True
            pNode = pNode.Parent
        Loop
    End Sub
End Module
