' Builds a one-row, one-cell table that holds a control for each filter dimension of the pivot
' table. Each control is followed by a spacer of four non-breaking spaces.
Imports System.Web.UI.WebControls

Partial Friend NotInheritable Class DisplayFilter

    Private _ept As SysaLio.Pivot.ePivotTableControl

    Sub New(ByRef ept As SysaLio.Pivot.ePivotTableControl)
        MyBase.New()
        Me._ept = ept
    End Sub

    Public Function ToTable() As Table
        Dim objTable As New Table, objDM As Dimension

        ' --绘制标题条
        objTable.Rows.Add(New TableRow)
        ' Every filter control goes into this one cell, so the controls flow inline rather than in
        ' separate cells.
        objTable.Rows(objTable.Rows.Count - 1).Cells.Add(New TableCell)

        For Each objDM In Me._ept.PivotTable.FilterDimensions
            objTable.Rows(objTable.Rows.Count - 1).Cells(0).Controls.Add(Me.GetFilterDimensionControl(objDM))
            objTable.Rows(objTable.Rows.Count - 1).Cells(0).Controls.Add(Me.GetSpaceControl)
        Next

        Return objTable
    End Function

    Private Function GetSpaceControl() As Literal
        Dim lit As New Literal
        lit.Text = "&nbsp;&nbsp;&nbsp;&nbsp;"
        Return lit
    End Function

End Class
