Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SysaLio.Pivot

''' <summary>
''' The controls of a member's header cell, which the control's handlers answer.
''' </summary>
Public Class DisplayTests

    Private Shared Function Kinds(ByVal cell As TableCell) As String
        Return String.Join(",", cell.Controls.Cast(Of Control).Select(Function(c) c.GetType().Name))
    End Function

    <Fact>
    Public Sub MemberCellOffersWhatTheMemberAllows()
        Dim ept As New ePivotTableControl
        Dim d As Dimension = Factory.CreateDimension()
        Dim mems As New MemberCollection
        mems.Dimension = d
        Dim closed As Member = Factory.CreateMember()
        closed.Caption = "Bikes"
        closed.HasDimensionChild = True
        Dim leaf As Member = Factory.CreateMember()
        leaf.Caption = "Caps"
        mems.Add(closed)
        mems.Add(leaf)
        Dim cells As New DisplayCell_DimensionMember

        ' A member that can be opened: expand image and drill-down link, both carrying its ID.
        Dim cell As TableCell = cells.GetColDimensionMemberCell(closed, ept, Nothing, "s.gif", "e.gif", mems)
        Assert.Equal("ImageButton,LinkButton", Kinds(cell))
        Assert.Equal("e.gif", CType(cell.Controls(0), ImageButton).ImageUrl)
        Assert.Equal(CStr(closed.ID), CType(cell.Controls(1), LinkButton).Attributes("MemberID"))
        Assert.Equal("Bikes", CType(cell.Controls(1), LinkButton).Text)

        ' Opened, it offers the shrink image; drilled into, only the drill-up image and plain text.
        closed.Children.Add(Factory.CreateMember())
        cell = cells.GetColDimensionMemberCell(closed, ept, Nothing, "s.gif", "e.gif", mems)
        Assert.Equal("s.gif", CType(cell.Controls(0), ImageButton).ImageUrl)
        cell = cells.GetColDimensionMemberCell(closed, ept, Nothing, "s.gif", "e.gif", mems, "u.gif")
        Assert.Equal("ImageButton,Literal", Kinds(cell))
        Assert.Equal("u.gif", CType(cell.Controls(0), ImageButton).ImageUrl)

        ' A leaf of the last dimension, or any member with actions off, is plain text.
        Assert.Equal("Literal", Kinds(cells.GetColDimensionMemberCell(leaf, ept, Nothing, "s.gif", "e.gif", mems)))
        d.Child = Factory.CreateDimension()
        Assert.Equal("ImageButton,LinkButton", Kinds(cells.GetColDimensionMemberCell(leaf, ept, Nothing, "s.gif", "e.gif", mems)))
        ept.PivotTable.ActionEnabled = False
        Assert.Equal("Literal", Kinds(cells.GetColDimensionMemberCell(closed, ept, Nothing, "s.gif", "e.gif", mems)))
    End Sub

End Class
