' Builds a one-row table of level title cells for a member collection. It starts at the
' collection's own level and walks on through the dimension's later levels and then its child
' dimensions. When the member set's root has a CurrentMember, titles cover that member alone and
' its maximum depth. Otherwise they cover the given collection, and CreateTitleCell makes each
' cell.
Imports System.Web.UI.WebControls

Partial Friend NotInheritable Class DisplayDimensionsTitle

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Private _MemberSet As MemberSet
    Private _Mems As MemberCollection
    Private _CssClass As String

    Sub New(ByRef ept As SysaLio.Pivot.ePivotTableControl, ByRef ms As MemberSet, ByRef mems As MemberCollection, ByVal CssClass As String)
        MyBase.New()
        Me._ept = ept
        Me._MemberSet = ms
        Me._Mems = mems
        Me._CssClass = CssClass
    End Sub

    Public Function ToTable() As Table
        Dim objTable As New Table, Mems As MemberCollection, flag As Boolean
        Dim MaxDepth As Integer, LevelCount As Integer
        Dim dm As Dimension, lvl As Level
        If Me._MemberSet.RootMember.CurrentMember IsNot Nothing Then
            Mems = Me._MemberSet.RootMember.CurrentMember.ParentMembers.Clone
            Mems.Clear()
            Mems.Add(Me._MemberSet.RootMember.CurrentMember)
            MaxDepth = Mems.GetMaxDepth
        Else
            Mems = Me._Mems
            MaxDepth = Mems.MaxDepth
        End If

        objTable.Rows.Add(New TableRow)
        If Mems.Count > 0 Then
            ' The number of title cells to emit. For example, members at depth 2 with a maximum
            ' depth of 4 give 3 cells.
            LevelCount = MaxDepth - Mems(0).Depth + 1
            dm = Mems.Dimension
            flag = False
            Do While dm IsNot Nothing
                For Each lvl In dm.Levels
                    ' Cells start at the level that is the same object as Mems.Level. They
                    ' continue through later levels and child dimensions until LevelCount reaches
                    ' 0.
                    If lvl Is Mems.Level And flag = False Then flag = True
                    If flag Then
                        objTable.Rows(0).Cells.Add(CreateTitleCell(dm, lvl))
                        LevelCount -= 1
                        If LevelCount <= 0 Then Exit Do
                    End If
                Next
                dm = dm.Child
            Loop
        Else
            ' An empty collection still gets one title, for its dimension's first level.
            objTable.Rows(0).Cells.Add(CreateTitleCell(Mems.Dimension, Mems.Dimension.Levels(0)))
        End If

        Return objTable
    End Function

End Class
