Imports System.Web.UI.WebControls

Partial Friend NotInheritable Class DisplayDimensionsTitle

    ''' <summary>
    ''' A level caption as a link that opens the filter tree of its dimension.
    ''' </summary>
    Private Function CreateTitleCell(ByRef dm As Dimension, ByRef lvl As Level) As TableCell
        Dim objCell As New TableCell
        Dim lbTitle As New LinkButton
        objCell.CssClass = Me._CssClass
        lbTitle.Text = lvl.Caption
        lbTitle.CssClass = Me._ept.DimensionTitleLinkCssClass
        lbTitle.Attributes("DimensionID") = dm.ID
        AddHandler lbTitle.Click, AddressOf Me._ept.FilterLinkButton_Click
        objCell.Controls.Add(lbTitle)
        Return objCell
    End Function

End Class
