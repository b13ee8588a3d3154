' Turns one cell set into an HTML table of data cells. Its flat Cells list is laid out row by row,
' with ColumnCount cells in each row. One shared DisplayCell_DataCell renders every cell, and its
' Cell is reset before each GetDataCell call.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayCellSetTable

    Private _CellSet As CellSet
    Private _ept As SysaLio.Pivot.ePivotTableControl

    Sub New(ByRef cs As CellSet, ByRef ept As SysaLio.Pivot.ePivotTableControl)
        MyBase.New()
        Me._CellSet = cs
        Me._ept = ept
    End Sub

    Function ToTable() As Table
        Dim objTable As New Table
        Dim objDataCell As New DisplayCell_DataCell
        ' An empty cell set gives a table with no rows.
        If Me._CellSet.Cells.Count = 0 Then
            objTable = New Table
            Return objTable
        End If
        ' The division is floating point and the loop bound is converted to Integer. For example,
        ' 12 cells in 4 columns give rows 0 to 2.
        For Row As Integer = 0 To Me._CellSet.Cells.Count / Me._CellSet.ColumnCount - 1
            Dim objRow As New TableRow
            For col As Integer = 0 To Me._CellSet.ColumnCount - 1
                ' Row*ColumnCount+col is the cell's position in the flat list. Positions divisible
                ' by 13, such as 0, 13 and 26, pass True to GetDataCell; all others pass False.
                If (Row * Me._CellSet.ColumnCount + col) Mod 13 = 0 Then
                    objDataCell.Cell = Me._CellSet.Cells(Row * Me._CellSet.ColumnCount + col)
                    objRow.Cells.Add(objDataCell.GetDataCell(Me._ept, True))
                Else
                    objDataCell.Cell = Me._CellSet.Cells(Row * Me._CellSet.ColumnCount + col)
                    objRow.Cells.Add(objDataCell.GetDataCell(Me._ept, False))
                End If
            Next
            objTable.Rows.Add(objRow)
        Next
        Return objTable
    End Function

End Class
