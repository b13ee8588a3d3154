Imports System.Web.UI.WebControls

Partial Friend NotInheritable Class DisplayFilter

    ''' <summary>
    ''' One filter dimension as a link that opens its filter tree: the filter image, the
    ''' dimension's caption and the captions of its filter members, or of its All member when
    ''' there are none.
    ''' </summary>
    Private Function GetFilterDimensionControl(ByRef objDM As Dimension) As LinkButton
        Dim lbFilter As New LinkButton
        Dim imgFilter As New Image
        Dim litCaption As New Literal
        Dim strMembers As String = ""
        Dim objMem As Member

        For Each objMem In objDM.FilterMembers
            If strMembers <> "" Then strMembers &= ", "
            strMembers &= objMem.Caption
        Next
        If strMembers = "" Then strMembers = objDM.AllMember.Caption

        imgFilter.ImageUrl = Me._ept.PivotTable.FilterImageURL
        litCaption.Text = objDM.Caption & ": " & strMembers
        lbFilter.Controls.Add(imgFilter)
        lbFilter.Controls.Add(litCaption)
        lbFilter.CssClass = Me._ept.FilterLinkCssClass
        lbFilter.Attributes("DimensionID") = objDM.ID
        AddHandler lbFilter.Click, AddressOf Me._ept.FilterLinkButton_Click
        Return lbFilter
    End Function

End Class
