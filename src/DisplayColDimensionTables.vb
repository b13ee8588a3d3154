' Builds the full column header. It creates one DisplayColDimensionTable per member collection of
' the column member set and joins them side by side with JoinTable in emCol mode. When the column
' root has a CurrentMember, only that member is shown, wrapped in a set with one collection.
' Measures are attached only when measures sit on columns, taken from the cell set with the same
' index.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayColDimensionTables

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Sub New(ByRef ept As SysaLio.Pivot.ePivotTableControl)
        MyBase.New()
        Me._ept = ept
    End Sub

    Function ToTable() As Table
        Dim objLastTable, objTable As Table, objDCDT As DisplayColDimensionTable
        Dim i As Integer, Measures As MeasureCollection
        Dim objMemberSet As MemberSet
        objLastTable = New Table

        Dim tmpMember As Member = Me._ept.PivotTable.ColDimensionTree.MemberSet.RootMember.CurrentMember

        If tmpMember IsNot Nothing Then
            objMemberSet = New MemberSet
            ' Cloning the found member's ParentMembers and then clearing the clone gives an empty
            ' collection. The current member is then added as its only item.
            objMemberSet.Add(Me._ept.PivotTable.ColDimensionTree.MemberSet.FindMember(tmpMember.ID).ParentMembers.Clone)
            objMemberSet(0).Clear()
            objMemberSet(0).Add(tmpMember)
        Else
            objMemberSet = Me._ept.PivotTable.ColDimensionTree.MemberSet
        End If

        For i = 0 To objMemberSet.Count - 1
            ' In any other position Measures is never assigned and stays Nothing, so no measures
            ' row is added.
            If Me._ept.PivotTable.MeasuresPosition = EnumMeasuresPosition.emCol Then Measures = Me._ept.PivotTable.DataSet.CellSets(i).Measures
            objDCDT = New DisplayColDimensionTable(objMemberSet(i), Measures, Me._ept, (tmpMember IsNot Nothing))
            objDCDT.ExpandImageURL = Me.ExpandImageURL
            objDCDT.ShrinkImageURL = Me.ShrinkImageURL
            objTable = objDCDT.ToTable
            If i = 0 Then
                objLastTable = objTable
            Else
                objLastTable = mdlTable.JoinTable(objLastTable, objTable, EnumJoinType.emCol)
            End If
        Next

        Return objLastTable
    End Function


    Public Property ExpandImageURL() As String
    Public Property ShrinkImageURL() As String

End Class
