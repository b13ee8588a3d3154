' Builds the whole row header. It creates one DisplayRowDimensionTable per member collection of
' the row member set and stacks them vertically with JoinTable in emRow mode. A CurrentMember on
' the row root narrows this to a set holding only that member, and its cells get the drill-up
' image. Only the first table uses the first-row title style. Measures are attached only when
' measures sit on rows, from the cell set with the same index.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayRowDimensionTables

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Sub New(ByRef ept As SysaLio.Pivot.ePivotTableControl)
        MyBase.New()
        Me._ept = ept
    End Sub

    Function ToTable() As Table
        Dim objLastTable, objTable As Table, objDRDT As DisplayRowDimensionTable, i As Integer, Measures As MeasureCollection
        Dim objMemberSet As MemberSet
        objLastTable = New Table

        Dim tmpMember As Member = Me._ept.PivotTable.RowDimensionTree.MemberSet.RootMember.CurrentMember

        If tmpMember IsNot Nothing Then
            objMemberSet = New MemberSet
            objMemberSet.Add(Me._ept.PivotTable.RowDimensionTree.MemberSet.FindMember(tmpMember.ID).ParentMembers.Clone)
            objMemberSet(0).Clear()
            objMemberSet(0).Add(tmpMember)
        Else
            objMemberSet = Me._ept.PivotTable.RowDimensionTree.MemberSet
        End If

        For i = 0 To objMemberSet.Count - 1
            ' In any other position Measures is never assigned and stays Nothing, so no measures
            ' column is built.
            If Me._ept.PivotTable.MeasuresPosition = EnumMeasuresPosition.emRow Then Measures = Me._ept.PivotTable.DataSet.CellSets(i).Measures
            objDRDT = New DisplayRowDimensionTable(objMemberSet(i), Measures, Me._ept, (tmpMember IsNot Nothing), (i = 0))
            objDRDT.ExpandImageURL = Me.ExpandImageURL
            objDRDT.ShrinkImageURL = Me.ShrinkImageURL
            objTable = objDRDT.ToTable
            If i = 0 Then
                objLastTable = objTable
            Else
                objLastTable = mdlTable.JoinTable(objLastTable, objTable, EnumJoinType.emRow)
            End If
        Next

        Return objLastTable
    End Function

    Public Property ExpandImageURL() As String
    Public Property ShrinkImageURL() As String

End Class
