Imports System.Web.UI.WebControls
Imports SysaLio.Pivot

''' <summary>
''' The model's own rules: the filter tree and children from the data source, the initial member
''' tree, table joining, image segments and a dimension's total options.
''' </summary>
Public Class ModelTests

    Private Shared Function ProductTable() As PivotTable
        Dim pt As New PivotTable
        pt.FilterDimensions.Add(RefreshTests.NewDim("Product", "Category", "Subcategory"))
        Dim ds As New AnalysisServiceDataSource
        ds.Name = "Sales"
        ds.ConnectionString = "Data Source=" & TestFiles.CubeFile
        pt.DataSource = ds
        Return pt
    End Function

    <Fact>
    Public Sub FilterTreeLoadsOnlyTheAncestorsOfFilterMembers()
        Dim pt As PivotTable = ProductTable()
        Dim d As Dimension = pt.FilterDimensions(0)

        ' With no filter members only the All member comes, to be opened on demand.
        Dim tree As MemberCollection = pt.DataSource.GetFilterTree(d, d.FilterMembers, pt)
        Assert.Equal(1, tree.Count)
        Assert.Equal("[Product].[Product].[All]", tree(0).UniqueName)
        Assert.True(tree(0).HasDimensionChild)
        Assert.Equal(0, tree(0).Children.Count)

        ' Children are numbered from BaseID and keep the dimension for later look-ups.
        Dim categories As MemberCollection = pt.DataSource.GetChildren(tree(0), 500, pt)
        Assert.Equal(New String() {"Bikes", "Accessories", "Clothing"}, categories.Cast(Of Member).Select(Function(m) m.Name).ToArray())
        Assert.Equal(New Integer() {500, 501, 502}, categories.Cast(Of Member).Select(Function(m) m.ID).ToArray())
        Assert.Same(d, categories.Dimension)
        tree(0).Children = categories
        Dim subcategories As MemberCollection = pt.DataSource.GetChildren(categories(0), 600, pt)
        Assert.Equal("Subcategory", subcategories(1).LevelName)
        Assert.False(subcategories(1).HasDimensionChild)

        ' A filter member's ancestors come loaded; other members stay closed.
        d.FilterMembers.Add(subcategories(1))
        tree = pt.DataSource.GetFilterTree(d, d.FilterMembers, pt)
        Dim bikes As Member = tree(0).Children(0)
        Assert.Equal("Bikes", bikes.Name)
        Assert.Equal("[Product].[Product].&[Road Bikes]", bikes.Children(1).UniqueName)
        Assert.Equal(0, bikes.Children(1).Children.Count)
        Assert.Equal(0, tree(0).Children(1).Children.Count)
        Assert.True(tree(0).Children(1).HasDimensionChild)
    End Sub

    <Fact>
    Public Sub InitePivotTableFollowsInitExpandedMembers()
        Dim d As Dimension = Factory.CreateDimension()
        Dim levels(2) As Level
        Dim path(1) As Member
        For i As Integer = 0 To 2
            levels(i) = Factory.CreateLevel()
            d.Levels.Add(levels(i))
        Next
        For i As Integer = 0 To 1
            path(i) = Factory.CreateMember()
            levels(i).InitExpandedMember = path(i)
        Next
        levels(2).InitExpandedMember = Factory.CreateMember()
        Dim pt As New PivotTable
        pt.RowDimensionTree.Dimensions.Add(d)
        pt.ColDimensionTree.Dimensions.Add(Factory.CreateDimension())
        pt.ColDimensionTree.Dimensions(0).Levels.Add(Factory.CreateLevel())

        pt.InitePivotTable()

        ' One member per level down the path; only the deepest keeps emExpand, and the last level
        ' of the last dimension is only tagged.
        Dim top As MemberCollection = pt.RowDimensionTree.MemberSet(0)
        Assert.Same(path(0), top(0))
        Assert.Equal(EnumAction.emNoSet, path(0).Action)
        Assert.Same(path(1), path(0).Children(0))
        Assert.Same(path(0), path(1).Parent)
        Assert.Equal(EnumAction.emExpand, path(1).Action)
        Assert.Equal(0, path(1).Children.Count)
        Assert.Same(levels(2), path(1).Children.Level)
        ' A level with no initial member leaves an empty, tagged collection.
        Assert.Equal(0, pt.ColDimensionTree.MemberSet(0).Count)
        Assert.Same(pt.ColDimensionTree.Dimensions(0).Levels(0), pt.ColDimensionTree.MemberSet(0).Level)

        ' A tree that holds members is kept by later calls.
        path(1).Action = EnumAction.emShrink
        pt.InitePivotTable()
        Assert.Same(top, pt.RowDimensionTree.MemberSet(0))
        Assert.Equal(EnumAction.emShrink, path(1).Action)
    End Sub

    Private Shared Function Row(ParamArray spans() As Integer) As TableRow
        Dim tr As New TableRow
        For Each s As Integer In spans
            Dim tc As New TableCell
            tc.RowSpan = s
            tr.Cells.Add(tc)
        Next
        Return tr
    End Function

    <Fact>
    Public Sub JoinTableStacksRowsOrPairsThemBySpan()
        Dim t1 As New Table, t2 As New Table
        t1.Rows.Add(Row(2, 2))
        t2.Rows.Add(Row(1))
        t2.Rows.Add(Row(0))
        Dim side As Table = mdlTable.JoinTable(t1, t2, EnumJoinType.emCol)
        Assert.Equal(2, side.Rows.Count)
        Assert.Equal(3, side.Rows(0).Cells.Count)
        Assert.Equal(1, side.Rows(1).Cells.Count)
        Assert.Equal(3, mdlTable.TableColumns(side))
        Assert.Equal(2, mdlTable.TableRows(side))

        ' Uneven heights: the shorter table's rows go in until it has caught up.
        t1 = New Table : t2 = New Table
        t1.Rows.Add(Row(1))
        t1.Rows.Add(Row(1))
        t1.Rows.Add(Row(1))
        t2.Rows.Add(Row(2))
        side = mdlTable.JoinTable(t1, t2, EnumJoinType.emCol)
        Assert.Equal(New Integer() {2, 1, 1}, side.Rows.Cast(Of TableRow).Select(Function(r) r.Cells.Count).ToArray())

        ' The first table runs out while it is still the shorter one: the second goes on alone.
        t1 = New Table : t2 = New Table
        t1.Rows.Add(Row(1))
        t2.Rows.Add(Row(3))
        t2.Rows.Add(Row(1))
        side = mdlTable.JoinTable(t1, t2, EnumJoinType.emCol)
        Assert.Equal(New Integer() {2, 1}, side.Rows.Cast(Of TableRow).Select(Function(r) r.Cells.Count).ToArray())

        ' Joining moves the cells, so the stacked case takes new tables.
        t1 = New Table : t2 = New Table
        t1.Rows.Add(Row(1, 3))
        t2.Rows.Add(Row(2))
        t2.Rows.Add(Row(2))
        Dim stacked As Table = mdlTable.JoinTable(t1, t2, EnumJoinType.emRow)
        Assert.Equal(3, stacked.Rows.Count)
        Assert.Equal(5, mdlTable.TableRows(stacked))
    End Sub

    <Fact>
    Public Sub ImageSegmentsLetTheLastMatchWin()
        Dim model As New MeasureDisplayModel_Image
        model.DefaultImageURL = "none.gif"
        model.Segments.Add(Factory.CreateSegment(0, EnumBeginValueCompareModel.emBiggishAndEqual, 10, EnumEndValueCompareModel.emLesser, "a.gif"))
        model.Segments.Add(Factory.CreateSegment(5, EnumBeginValueCompareModel.emBiggish, 20, EnumEndValueCompareModel.emLesserAndEqual, "b.gif"))
        Assert.Equal("a.gif", model.GetImageURL(0))
        Assert.Equal("a.gif", model.GetImageURL(5))
        Assert.Equal("b.gif", model.GetImageURL(7))
        Assert.Equal("b.gif", model.GetImageURL(20))
        Assert.Equal("none.gif", model.GetImageURL(-1))
        Assert.Equal("none.gif", model.GetImageURL(20.01))
        ' Nothing counts as 0; text that is no number keeps the default.
        Assert.Equal("a.gif", model.GetImageURL(Nothing))
        Assert.Equal("none.gif", model.GetImageURL("n/a"))
    End Sub

    <Fact>
    Public Sub SingleColumnForcesTotalsBefore()
        Dim d As Dimension = Factory.CreateDimension()
        Assert.False(d.Beforetotal)
        d.SingleColumn = True
        Assert.True(d.Beforetotal)
        Assert.ThrowsAny(Of Exception)(Sub() d.Beforetotal = True)
        d.SingleColumn = False
        Assert.True(d.Beforetotal)
        d.Beforetotal = False
        Assert.False(d.Beforetotal)
    End Sub

End Class
