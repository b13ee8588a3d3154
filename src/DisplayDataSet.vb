' Builds single TableCells for the pivot grid: data value cells, row and column member headers,
' subtotal and total labels, and measure captions. Header spans come from the member's child
' count, its depth against the member set's MaxDepth and the number of measures, so each header
' covers the rows or columns of what it groups. A measure count of zero or null is treated as 1
' throughout. DisplayCell_DataCell needs its Cell property set before GetDataCell is called.
' Member header cells get their content from FillMemberCell.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayCell
	Public Function GetNullCell() As TableCell
		Return New TableCell
	End Function
End Class

Friend NotInheritable Class DisplayCell_DataCell

	''' <summary>
	''' Every value, style and member that GetDataCell and FillTD read comes from this cell.
	''' </summary>
	Public Property Cell() As Cell

#Region " Methods "
	Public Function GetDataCell(ByRef objept As ePivotTableControl, ByVal blnDemo As Boolean) As TableCell
		Dim dd As New TableCell
		Dim mdm_Measure As MeasureDisplayModel
		Dim mdm_Value As New MeasureDisplayModel_Value
		Dim mdm_Image As New MeasureDisplayModel_Image

		' The raw value is stored as an attribute beside the formatted text.
		dd.Attributes.Add("Value", Me.Cell.Value)
		dd.ApplyStyle(Me.Cell.Style)
		' Class order: default data row, then total when the row member's UniqueName equals
		' TotalTitle, otherwise subtotal when the row member has children.
		dd.CssClass = objept.DataRowCssClass
		If Not Me.Cell.RowMember Is Nothing Then
			If Me.Cell.RowMember.UniqueName = objept.PivotTable.TotalTitle Then
				dd.CssClass = objept.DataRowTotalCssClass
			ElseIf Me.Cell.RowMember.Children.Count > 0 Then
				dd.CssClass = objept.DataRowSubTotalCssClass
			End If
		End If
		' With no measure (a cell set without measures) or no display models, the value is
		' shown as text. Otherwise each matching model adds its own control, so one cell can hold
		' both text and an image. Types must match exactly; a subclass of either model type adds
		' nothing.
		If Me.Cell.Measure Is Nothing OrElse Me.Cell.Measure.DisplayModels.Count = 0 Then
			FillTD(dd, mdm_Value, blnDemo)
		Else
			For Each mdm_Measure In Me.Cell.Measure.DisplayModels
				If mdm_Measure.GetType.Equals(mdm_Value.GetType) Then
					FillTD(dd, mdm_Value, blnDemo)
				ElseIf mdm_Measure.GetType.Equals(mdm_Image.GetType) Then
					' The local model is replaced by the measure's own image model, so its
					' GetImageURL decides the picture.
					mdm_Image = mdm_Measure
					FillTD(dd, mdm_Image, blnDemo)
				End If
			Next
		End If
		Return dd
	End Function
#End Region

#Region " Private Methods "
	''' <summary>
	''' In demo mode the fixed text replaces the formatted value.
	''' </summary>
	Private Sub FillTD(ByRef td As TableCell, ByRef mdm As MeasureDisplayModel_Value, ByVal blnDemo As Boolean)
		Dim ldv As New Literal
		If blnDemo Then
			ldv.Text = "Demo"    '---in demo mode,we show this
		Else
			ldv.Text = Me.Cell.FormattedValue
		End If
		td.Controls.Add(ldv)
	End Sub

	Private Sub FillTD(ByRef td As TableCell, ByRef mdm As MeasureDisplayModel_Image, ByVal blnDemo As Boolean)
		Dim iig As New Image
		' The URL comes from the raw value; this overload shows the image whether or not demo mode
		' is on.
		iig.ImageUrl = mdm.GetImageURL(Me.Cell.Value)
		td.Controls.Add(iig)
	End Sub
#End Region
End Class

Partial Friend NotInheritable Class DisplayCell_DimensionMember

#Region " Methods "
	Public Function GetRowDimensionMemberCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection, ByVal ShrinkImageURL As String, ByVal ExpandImageURL As String, ByRef mems As MemberCollection, Optional ByVal DrillUpImageUrl As String = "", Optional ByVal SingleColumn As Boolean = False) As TableCell
		Dim ids As New TableCell
		Dim intMeasureCount As Integer
		' Defaults to 1 so that span products are never zero when there are no measures.
		intMeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			intMeasureCount = objMeasures.Count
		End If
		If SingleColumn Then
			' In single-column layout the member spans only its own measure rows.
			If intMeasureCount > 1 Then ids.RowSpan = intMeasureCount
		Else
			' Example: ChildCount 2 and 3 measures give RowSpan (2+1)*3 = 9.
			If mem.ChildCount > 0 Or intMeasureCount > 1 Then ids.RowSpan = (mem.ChildCount + 1) * intMeasureCount
		End If

		If SingleColumn Then
			ids.ColumnSpan = objept.PivotTable.RowDimensionTree.MemberSet.MaxDepth
		Else
			If mem.Children.Count = 0 Then
				' A leaf stretches to the deepest level: MaxDepth 4 at depth 2 gives ColumnSpan 3.
				' A parent whose first child is depth 3 while it is depth 1 spans the gap of 2;
				' otherwise the span stays at its default.
				ids.ColumnSpan = objept.PivotTable.RowDimensionTree.MemberSet.MaxDepth - mem.Depth + 1
			ElseIf mem.Children(0).Depth - mem.Depth > 1 Then
				ids.ColumnSpan = mem.Children(0).Depth - mem.Depth
			End If
		End If

		If SingleColumn Then
			Dim l As New Literal
			Dim MemberSpaceCount As Integer
			If Not objept.PivotTable.RowDimensionTree.MemberSet.RootMember.CurrentMember() Is Nothing Then
				' Indentation is measured from the root's current member, or from depth 1 when
				' there is none. Each level adds four non-breaking spaces, so depth 3 under a root
				' at depth 1 gives eight.
				MemberSpaceCount = mem.Depth - objept.PivotTable.RowDimensionTree.MemberSet.RootMember.CurrentMember().Depth
			Else
				MemberSpaceCount = mem.Depth - 1
			End If
			l.Text = Replace(Space(MemberSpaceCount), " ", "&nbsp;&nbsp;&nbsp;&nbsp;")
			ids.Controls.Add(l)
		End If
		FillMemberCell(ids, mem, objept, ShrinkImageURL, ExpandImageURL, mems, DrillUpImageUrl)
		' In single-column layout, parent members take the subtotal style.
		If SingleColumn And mem.Children.Count > 0 Then
			ids.CssClass = objept.RowDimensionSubTotalCssClass
		Else
			ids.CssClass = objept.RowDimensionCssClasss
		End If
		Return ids
	End Function

	Public Function GetColDimensionMemberCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection, ByVal ShrinkImageURL As String, ByVal ExpandImageURL As String, ByRef mems As MemberCollection, Optional ByVal DrillUpImageUrl As String = "") As TableCell
		Dim ids As New TableCell
		Dim MeasureCount As Integer
		MeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			MeasureCount = objMeasures.Count
		End If
		' Mirrors the row header, with children and measures setting the width and depth setting
		' the height.
		If mem.ChildCount > 0 Or MeasureCount > 1 Then ids.ColumnSpan = (mem.ChildCount + 1) * MeasureCount

		If mem.Children.Count = 0 Then
			ids.RowSpan = objept.PivotTable.ColDimensionTree.MemberSet.MaxDepth - mem.Depth + 1
		ElseIf mem.Children(0).Depth - mem.Depth > 1 Then
			ids.RowSpan = mem.Children(0).Depth - mem.Depth
		End If

		FillMemberCell(ids, mem, objept, ShrinkImageURL, ExpandImageURL, mems, DrillUpImageUrl)
		ids.CssClass = objept.ColDimensionCssClasss
		Return ids
	End Function

	Public Function GetRowDimensionMemberSubTotalCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection) As TableCell
		Dim ids As New TableCell
		Dim MeasureCount As Integer
		MeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			MeasureCount = objMeasures.Count
		End If
		If MeasureCount > 1 Then ids.RowSpan = MeasureCount
		' Spans from the first child's depth down to MaxDepth, so mem needs at least one child:
		' MaxDepth 4 and a child at depth 3 give 2.
		ids.ColumnSpan = objept.PivotTable.RowDimensionTree.MemberSet.MaxDepth - mem.Children(0).Depth + 1
		ids.Text = mem.Caption & "&nbsp;" & objept.PivotTable.SubtotalTitle
		ids.CssClass = objept.RowDimensionSubTotalCssClass
		Return ids
	End Function

	Public Function GetColDimensionMemberSubTotalCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection) As TableCell
		Dim ids As New TableCell
		Dim MeasureCount As Integer
		MeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			MeasureCount = objMeasures.Count
		End If
		If MeasureCount > 1 Then ids.ColumnSpan = MeasureCount

		ids.RowSpan = objept.PivotTable.ColDimensionTree.MemberSet.MaxDepth - mem.Children(0).Depth + 1
		ids.Text = mem.Caption & "&nbsp;" & objept.PivotTable.SubtotalTitle
		ids.CssClass = objept.ColDimensionSubTotalCssClass
		Return ids
	End Function

	Public Function GetRowDimensionMemberTotalCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection) As TableCell
		Dim ids As New TableCell
		Dim MeasureCount As Integer
		MeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			MeasureCount = objMeasures.Count
		End If
		If MeasureCount > 1 Then ids.RowSpan = MeasureCount
		ids.ColumnSpan = objept.PivotTable.RowDimensionTree.MemberSet.MaxDepth
		' The label joins the dimension caption with the member caption, so the member's
		' collection must carry its dimension.
		ids.Text = mem.ParentMembers.Dimension.Caption & "&nbsp;" & mem.Caption
		ids.CssClass = objept.RowDimensionTotalCssClass
		Return ids
	End Function

	Public Function GetColDimensionMemberTotalCell(ByRef mem As Member, ByRef objept As ePivotTableControl, ByRef objMeasures As MeasureCollection) As TableCell
		Dim ids As New TableCell
		Dim MeasureCount As Integer
		MeasureCount = 1
		If Not objMeasures Is Nothing AndAlso objMeasures.Count > 0 Then
			MeasureCount = objMeasures.Count
		End If
		If MeasureCount > 1 Then ids.ColumnSpan = MeasureCount
		' A total spans every depth level of the column tree and one column per measure.
		ids.RowSpan = objept.PivotTable.ColDimensionTree.MemberSet.MaxDepth
		ids.Text = mem.ParentMembers.Dimension.Caption & "&nbsp;" & mem.Caption
		ids.CssClass = objept.ColDimensionTotalCssClass
		Return ids
	End Function
#End Region

End Class

Friend NotInheritable Class DisplayCell_Measure

#Region " Methods "

	Public Function GetMeasureCell(ByRef objMeasure As Measure, ByRef objept As ePivotTableControl) As TableCell
		Dim ms As New TableCell
		ms.Text = objMeasure.Caption
		ms.CssClass = objept.MeasureCssClass
		Return ms
	End Function

#End Region
End Class
