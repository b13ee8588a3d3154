' Assembles the data region from the data set's cell sets, which are indexed as row dimension
' index times column dimension count plus column dimension index. For each row dimension, the cell
' set tables are joined side by side into one band. The bands are then stacked, and every band
' after the first gets an extra empty row on top. When a root has a CurrentMember, only the single
' index from GetMembersIndex is used on that axis.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayDataSetTable

    Private _ept As SysaLio.Pivot.ePivotTableControl
    Sub New(ByRef ept As SysaLio.Pivot.ePivotTableControl)
        MyBase.New()
        Me._ept = ept
    End Sub

    Function ToTable() As Table
        Dim ColIndexStart, ColIndexEnd, RowIndexStart, RowIndexEnd As Integer
        Dim RowIndex, ColIndex As Integer

        '该数据集是在CellSetTable层次的数据集，而非数据层次
        '行数只计算最后一层次子维度的数量，所以总行数不能大于子维度数。
        Dim objTable As Table, objLastTable As Table
        Dim objTRTitle As TableRow
        Dim objCellSetTable As DisplayCellSetTable, objCSTable As Table

        ' With no current member, every row dimension index from 0 to Count-1 is used.
        If Me._ept.PivotTable.RowDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
            RowIndexStart = 0
            RowIndexEnd = Me._ept.PivotTable.RowDimensionTree.Dimensions.Count - 1
        Else
            RowIndexStart = Me._ept.PivotTable.RowDimensionTree.MemberSet.RootMember.GetMembersIndex(Me._ept.PivotTable.RowDimensionTree.MemberSet)
            RowIndexEnd = RowIndexStart
        End If
        If Me._ept.PivotTable.ColDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
            ColIndexStart = 0
            ColIndexEnd = Me._ept.PivotTable.ColDimensionTree.Dimensions.Count - 1
        Else
            ColIndexStart = _
                Me._ept.PivotTable.ColDimensionTree.MemberSet.RootMember.GetMembersIndex(Me._ept.PivotTable.ColDimensionTree.MemberSet)
            ColIndexEnd = ColIndexStart
        End If

        For RowIndex = RowIndexStart To RowIndexEnd
            For ColIndex = ColIndexStart To ColIndexEnd
                ' For example, with 3 column dimensions, row 1 and column 2 read cell set 1*3+2 =
                ' 5.
                objCellSetTable = New _
                    DisplayCellSetTable(Me._ept.PivotTable.DataSet.CellSets(RowIndex * Me._ept.PivotTable.ColDimensionTree.Dimensions.Count + ColIndex), Me._ept)
                objCSTable = objCellSetTable.ToTable
                If ColIndex = ColIndexStart Then
                    objTable = objCSTable
                Else
                    objTable = mdlTable.JoinTable(objTable, objCSTable, EnumJoinType.emCol)
                End If
            Next

            If RowIndex = RowIndexStart Then
                objLastTable = objTable
            Else
                ' Bands after the first get a leading empty cell spanning all their columns,
                ' styled with RowDimensionTitleCssClass, before being stacked under the earlier
                ' bands.
                objTRTitle = New TableRow
                objTRTitle.Cells.Add(New TableCell)
                objTRTitle.Cells(0).ColumnSpan = mdlTable.TableColumns(objTable)
                objTRTitle.Cells(0).CssClass = Me._ept.RowDimensionTitleCssClass
                objTable.Rows.AddAt(0, objTRTitle)
                objLastTable = mdlTable.JoinTable(objLastTable, objTable, EnumJoinType.emRow)
            End If
        Next

        Return objLastTable
    End Function

End Class
