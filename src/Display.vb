' Assembles the complete web control for the pivot table: an outer table whose first row holds the
' filter region and whose second row holds a scrollable data panel. The data panel is built from
' four tables (an empty corner, the row dimension headers, the column dimension headers and the
' data set), which are joined into one grid. The constructor refreshes the row and column member
' sets, so the dimension tables built later in ToTable see current members. Building the panel
' also registers a startup script that restores the panel's scroll position after a postback.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI.WebControls

Friend NotInheritable Class Display

#Region " Members "
''' <summary>
''' Supplies the pivot table, the CSS class names, the page and the client references for the scroll
''' values.
''' </summary>
Private _ept As ePivotTableControl
#End Region

#Region " Constructor "
Public Sub New(ByRef ept As ePivotTableControl)
Me._ept = ept

Me._ept.PivotTable.RowDimensionTree.MemberSet.Refresh()
Me._ept.PivotTable.ColDimensionTree.MemberSet.Refresh()
End Sub
#End Region

#Region " Properties "
''' <summary>
''' Both image URLs are copied into the row and column dimension builders in CreateDataPanel, so
''' they must be set before ToTable is called.
''' </summary>
Public Property ExpandImageURL() As String

Public Property ShrinkImageURL() As String
#End Region

#Region " Methods "
''' <summary>
''' ToTable
''' </summary>
''' <returns>Table</returns>
''' <remarks></remarks>
Public Function ToTable() As Table
Return Me.GeteptTable()
End Function

#End Region

#Region " Options "
''' <summary>
''' GeteptTable
''' </summary>
''' <returns>Table</returns>
''' <remarks></remarks>
Private Function GeteptTable() As Table
Dim eptTable As New System.Web.UI.WebControls.Table
Dim EditFilter As New DisplayFilter(Me._ept)
Dim FilterTable As Table = EditFilter.ToTable
FilterTable.CssClass = _ept.FilterRegionCssClass
' Row 0 holds the filter table and row 1 the data panel, each in a single cell.
eptTable.Rows.Add(New TableRow)
eptTable.Rows(eptTable.Rows.Count - 1).Cells.Add(New TableCell)
eptTable.Rows(eptTable.Rows.Count - 1).Cells(0).Controls.Add(FilterTable)

Dim DataregionPan As Panel = Me.CreateDataPanel()
eptTable.Rows.Add(New TableRow)
eptTable.Rows(eptTable.Rows.Count - 1).Cells.Add(New TableCell)
eptTable.Rows(eptTable.Rows.Count - 1).Cells(0).Controls.Add(DataregionPan)
eptTable.Rows(eptTable.Rows.Count - 1).Cells(0).CssClass = Me._ept.DataRegionPanParentCssClass

eptTable.CssClass = _ept.CssClass
eptTable.CellSpacing = 0
eptTable.CellPadding = 0
eptTable.ID = "t"
Return eptTable
End Function

Private Function CreateDataPanel() As Panel
Dim DRP As New Panel
Dim cdt As New DisplayColDimensionTables(Me._ept)
Dim rdt As New DisplayRowDimensionTables(Me._ept)
Dim srt As New DisplayDataSetTable(Me._ept)
Dim intColDimensionTableStartRowIndex As Integer
Dim intRowDimensionTableStartColIndex As Integer
cdt.ExpandImageURL = Me.ExpandImageURL
cdt.ShrinkImageURL = Me.ShrinkImageURL
rdt.ExpandImageURL = Me.ExpandImageURL
rdt.ShrinkImageURL = Me.ShrinkImageURL

Dim colDimensionTable As Table = cdt.ToTable
Dim rowDimensionTable As Table = rdt.ToTable
Dim dataSetTable As Table = srt.ToTable
Dim cornerTable As Table
' The column header table's row count sets how tall the corner is, and the row header table's
' column count sets how wide it is.
intColDimensionTableStartRowIndex = colDimensionTable.Rows.Count
intRowDimensionTableStartColIndex = mdlTable.TableColumns(rowDimensionTable)
'the start position to render row dimension table,mean that numbers of columns in corner table

cornerTable = CreateLeftTopEmptyTable(intColDimensionTableStartRowIndex - 1, intRowDimensionTableStartColIndex)
' The corner is joined with the row header table, the column header table with the data set, and
' then the two results with emCol; the corner's size is taken from the header tables.
Dim c2r As Table = mdlTable.JoinTable(cornerTable, rowDimensionTable, EnumJoinType.emRow)
Dim col As Table = mdlTable.JoinTable(colDimensionTable, dataSetTable, EnumJoinType.emRow)
Dim ept As Table = mdlTable.JoinTable(c2r, col, EnumJoinType.emCol)

ept.CellSpacing = 0
ept.CellPadding = 0
ept.CssClass = Me._ept.DataRegionCssClass
ept.ID = "DataRegionTable"

DRP.CssClass = Me._ept.DataRegionPanCssClass
DRP.Controls.Add(ept)
DRP.ID = "DataRegionPan"
' On scroll, the client writes the current positions into the two referenced fields so they post
' back to the server.
DRP.Attributes.Add("onscroll", "WriteScrollStatus(this," & _ept.ScrollLeftClientRefString & "," & _ept.ScrollTopClientRefString & ");")
'-----------------------------------------------------------
'---在重载后，根据Server的值设置DataPanel的滚动条位置
'---避免重载后Scroll复位
Dim SetScrollStatusClientScriptString As String
SetScrollStatusClientScriptString = ""
' When a reset is requested, the stored value is zeroed first, so SetScrollStatus then moves that
' axis back to 0.
If _ept.ResetScrollLeft Then SetScrollStatusClientScriptString = SetScrollStatusClientScriptString & _ept.ScrollLeftClientRefString & ".value=""0"";"
If _ept.ResetScrollTop Then SetScrollStatusClientScriptString = SetScrollStatusClientScriptString & _ept.ScrollTopClientRefString & ".value=""0"";"

' The panel is addressed on the client as the control's ClientID, an underscore, then the panel's
' ClientID.
SetScrollStatusClientScriptString = SetScrollStatusClientScriptString & "SetScrollStatus(""" & Me._ept.ClientID & "_" & DRP.ClientID & """," & _ept.ScrollLeftClientRefString & "," & _ept.ScrollTopClientRefString & ");"
' A new ID in the key makes each registration distinct, so RegisterStartupScript never skips one
' as a duplicate of an earlier type and key.
_ept.Page.ClientScript.RegisterStartupScript(Me.GetType, "SetScrollStatus_" & gManageID.NewID, SetScrollStatusClientScriptString, True)
'-----------------------------------------------------------

Return DRP
End Function

Private Function CreateLeftTopEmptyTable(ByVal rows As Integer, ByVal cols As Integer) As Table
Dim tpt As New Table

' Values of zero or less become 1: with a one-row column table, rows arrives as 0, and the corner
' still spans one row.
If rows <= 0 Then rows = 1
If cols <= 0 Then cols = 1
tpt.Rows.Add(New TableRow)
tpt.Rows(0).Cells.Add(New TableCell)
tpt.Rows(0).Cells(0).RowSpan = rows
tpt.Rows(0).Cells(0).ColumnSpan = cols
tpt.Rows(0).Cells(0).Text = "&nbsp;"
tpt.Rows(0).Cells(0).CssClass = Me._ept.DataRegionTopLeftCssClass

Return tpt
End Function
#End Region

End Class
