Imports System.Web.UI.WebControls

Partial Friend NotInheritable Class DisplayCell_DimensionMember

	''' <summary>
	''' Fills a member's header cell: the drill-up image and the caption as text on the drilled
	''' member; on any other, the expand or shrink image, then the caption, as a drill-down link
	''' where the member can be opened.
	''' Every button carries the member's ID for the control's handlers.
	''' </summary>
	Private Sub FillMemberCell(ByRef ids As TableCell, ByRef mem As Member, ByRef objept As ePivotTableControl, ByVal ShrinkImageURL As String, ByVal ExpandImageURL As String, ByRef mems As MemberCollection, ByVal DrillUpImageUrl As String)
		Dim blnOpen As Boolean
		' GetPositionMDX opens a member by its next level, or by the first level of the child
		' dimension.
		blnOpen = objept.PivotTable.ActionEnabled And (mem.HasDimensionChild Or mems.Dimension.Child IsNot Nothing)

		If DrillUpImageUrl <> "" Then
			Dim ibDrillUp As New ImageButton
			ibDrillUp.ImageUrl = DrillUpImageUrl
			ibDrillUp.Attributes("MemberID") = mem.ID
			AddHandler ibDrillUp.Click, AddressOf objept.DrillUpImageButton_Click
			ids.Controls.Add(ibDrillUp)
		End If

		' The drilled member is always shown open: the drill-up image is its only way out, and
		' its caption is plain text.
		If blnOpen And DrillUpImageUrl = "" Then
			Dim ibAction As New ImageButton
			ibAction.Attributes("MemberID") = mem.ID
			If mem.Children.Count > 0 Then
				ibAction.ImageUrl = ShrinkImageURL
				AddHandler ibAction.Click, AddressOf objept.ShrinkImageButton_Click
			Else
				ibAction.ImageUrl = ExpandImageURL
				AddHandler ibAction.Click, AddressOf objept.ExpandImageButton_Click
			End If
			ids.Controls.Add(ibAction)

			Dim lbCaption As New LinkButton
			lbCaption.Text = mem.Caption
			lbCaption.CssClass = objept.MemberLinkCssClass
			lbCaption.Attributes("MemberID") = mem.ID
			AddHandler lbCaption.Click, AddressOf objept.DrillDownLinkButton_Click
			ids.Controls.Add(lbCaption)
		Else
			Dim litCaption As New Literal
			litCaption.Text = mem.Caption
			ids.Controls.Add(litCaption)
		End If
	End Sub

End Class
