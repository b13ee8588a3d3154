Imports System.Globalization
Imports System.Web.UI.WebControls

''' <summary>
''' AnalysisServiceDataSource.Refresh over the stand-in cube (stubs/Sales.cube.xml): member trees
''' and cells. Expected sums are worked out by hand from the cube file's facts.
''' </summary>
Public Class RefreshTests

    ''' <summary>
    ''' Builds a dimension whose name, hierarchy and caption are the same string, so member unique
    ''' names take the form [name].[name].&amp;[key], the form Find and NewMember use. It adds one
    ''' level per given name, top level first. ModelTests calls it too.
    ''' </summary>
    Friend Shared Function NewDim(ByVal name As String, ByVal ParamArray levels() As String) As Dimension
        Dim d As Dimension = Factory.CreateDimension()
        d.Name = name
        d.Hierarchy = name
        d.Caption = name
        ' The All member's unique name is set by hand in the form the data source returns, e.g.
        ' "[Product].[Product].[All]", which ModelTests checks against GetFilterTree.
        d.AllMember.UniqueName = "[" & name & "].[" & name & "].[All]"
        d.AllMember.Caption = "All"
        For Each l As String In levels
            Dim lv As Level = Factory.CreateLevel()
            lv.Name = l
            lv.Caption = l
            d.Levels.Add(lv)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Two levels, so expanding a category opens its subcategories, and a subcategory is on the
    ''' last level, where only a child dimension can open further.
    ''' </summary>
    Private Shared Function Product() As Dimension
        Return NewDim("Product", "Category", "Subcategory")
    End Function

    ''' <summary>
    ''' A single level; the tests use it as a filter dimension or as the child dimension under
    ''' Product's last level.
    ''' </summary>
    Private Shared Function Channel() As Dimension
        Return NewDim("Channel", "Channel")
    End Function

    ''' <summary>
    ''' Only the unique name is set. That is enough for the data source to match filter members, as
    ''' the filter tests show.
    ''' </summary>
    Private Shared Function NewMember(ByVal uniqueName As String) As Member
        Dim m As Member = Factory.CreateMember()
        m.UniqueName = uniqueName
        Return m
    End Function

    ''' <summary>Rows: the given dimension (Product by default); columns: Time; both measures.</summary>
    Private Shared Function Pivot(Optional ByVal rows As Dimension = Nothing, Optional ByVal setUp As Action(Of PivotTable) = Nothing) As PivotTable
        ' Order matters: dimensions, measures and data source are in place before setUp runs, so
        ' setUp can change or clear them. setUp also runs before InitePivotTable, so settings such
        ' as Beforetotal or a pre-added member collection shape the first member tree. One refresh
        ' then fills members and cells.
        Dim pt As New PivotTable
        pt.RowDimensionTree.Dimensions.Add(If(rows, Product()))
        pt.ColDimensionTree.Dimensions.Add(NewDim("Time", "Year", "Quarter"))
        Dim cs As CellSet = Factory.CreateCellSet()
        ' Sales Amount comes before Quantity, so with measures on columns each column member gives
        ' two adjacent cells, amount first.
        For Each n As String In {"Sales Amount", "Quantity"}
            Dim m As Measure = Factory.CreateMeasure()
            m.Name = n
            cs.Measures.Add(m)
        Next
        pt.DataSet.CellSets.Add(cs)
        pt.DataSource = New AnalysisServiceDataSource With {.Name = "Sales", .ConnectionString = "Data Source=" & TestFiles.CubeFile}
        If setUp IsNot Nothing Then setUp(pt)
        pt.InitePivotTable()
        Refresh(pt)
        Return pt
    End Function

    ''' <summary>
    ''' Re-reads members and cells for the actions currently set on members; tests set an Action and
    ''' then call this again.
    ''' </summary>
    Private Shared Sub Refresh(ByVal pt As PivotTable)
        pt.DataSource.Refresh(pt)
    End Sub

    ''' <summary>
    ''' The search reaches nested members: "Mountain Bikes" is found under Bikes after an expand.
    ''' Only Product keys of the form [Product].[Product].&amp;[key] can be found.
    ''' </summary>
    Private Shared Function Find(ByVal pt As PivotTable, ByVal name As String) As Member
        Return pt.RowDimensionTree.MemberSet(0).FindByUniqueName("[Product].[Product].&[" & name & "]")
    End Function

    ''' <summary>A member tree as "A(A1,A2),B,Total".</summary>
    Private Shared Function Tree(ByVal mems As MemberCollection) As String
        ' Recurses into loaded children, e.g. "Bikes(Mountain Bikes,Road Bikes,Touring Bikes)". A
        ' member whose children are not loaded prints only its name, like a leaf.
        Return String.Join(",", mems.Cast(Of Member)().Select(Function(m) m.Name & If(m.Children.Count > 0, "(" & Tree(m.Children) & ")", "")))
    End Function

    Private Shared Function RowTree(ByVal pt As PivotTable) As String
        Return Tree(pt.RowDimensionTree.MemberSet(0))
    End Function

    ''' <summary>
    ''' With measures on columns, ColumnCount already counts each measure: 6 = 3 column members × 2
    ''' measures. With measures on rows, ColumnCount is 3 and each row holds one block per measure:
    ''' 3 × 2 = 6 cells.
    ''' </summary>
    Private Shared Function CellsPerRow(ByVal pt As PivotTable) As Integer
        Dim cs As CellSet = pt.DataSet.CellSets(0)
        Return cs.ColumnCount * If(pt.MeasuresPosition = EnumMeasuresPosition.emRow, cs.Measures.Count, 1)
    End Function

    ''' <summary>The cells' values row by row: "v,v,...|v,v,...", "-" for an empty cell.</summary>
    Private Shared Function Values(ByVal pt As PivotTable) As String
        ' Cells are taken in stored order, one row after another. Integer division drops any
        ' partial row.
        Dim cells As List(Of Cell) = pt.DataSet.CellSets(0).Cells.Cast(Of Cell)().ToList()
        Dim n As Integer = CellsPerRow(pt)
        ' CDec with the invariant culture prints a raw value such as "2535", whatever the thread
        ' culture. An empty cell (Value Nothing) prints "-".
        Return String.Join("|", Enumerable.Range(0, cells.Count \ n).Select(Function(r) String.Join(",", cells.Skip(r * n).Take(n).Select(Function(c) If(c.Value Is Nothing, "-", CDec(c.Value).ToString(CultureInfo.InvariantCulture))))))
    End Function

    ''' <summary>The row member of each row of cells.</summary>
    Private Shared Function RowNames(ByVal pt As PivotTable) As String
        ' The first cell of each row carries that row's member.
        Dim cells As List(Of Cell) = pt.DataSet.CellSets(0).Cells.Cast(Of Cell)().ToList()
        Dim n As Integer = CellsPerRow(pt)
        Return String.Join(",", Enumerable.Range(0, cells.Count \ n).Select(Function(r) cells(r * n).RowMember.Name))
    End Function

    ''' <summary>
    ''' Four rows: Bikes, Accessories, Clothing, Total. Each row holds amount and quantity for the
    ''' first year, the second year and the column total, e.g. Bikes 2535+2265=4800 and 45+36=81.
    ''' The Total row sums the column: 2535+2755+3170=8460.
    ''' </summary>
    Private Const FirstView As String = "2535,45,2265,36,4800,81|2755,24,2875,24,5630,48|3170,21,1880,12,5050,33|8460,90,7020,72,15480,162"

    <Fact>
    Public Sub FirstViewShowsFirstLevelsWithTotalsAfter()
        ' The invariant culture is set only while the pivot is built, so formatted values made
        ' during the refresh read "2,535.00". The Finally restores the thread culture even if
        ' building fails.
        Dim saved As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim pt As PivotTable
        Try
            pt = Pivot()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal("2025,2026,Total", Tree(pt.ColDimensionTree.MemberSet(0)))
        ' Three column members times two measures.
        Assert.Equal(6, pt.DataSet.CellSets(0).ColumnCount)
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowNames(pt))
        Assert.Equal(FirstView, Values(pt))
        ' Sales Amount: its format and fore colour (navy); Quantity: its back colour.
        Dim amount As Cell = pt.DataSet.CellSets(0).Cells(0)
        Dim quantity As Cell = pt.DataSet.CellSets(0).Cells(1)
        Assert.Equal("Sales Amount", amount.Measure.Name)
        Assert.Equal("2,535.00", amount.FormattedValue)
        Assert.Equal("45", quantity.FormattedValue)
        ' The colour is read late-bound through Object, so the check compares its R, G and B parts
        ' directly.
        Dim fore As Object = CObj(amount.Style).ForeColor
        Assert.Equal("0,0,128", fore.R & "," & fore.G & "," & fore.B)
        Assert.True(CObj(amount.Style).BackColor.IsEmpty)
        Dim back As Object = CObj(quantity.Style).BackColor
        Assert.Equal("255,255,240", back.R & "," & back.G & "," & back.B)
        Assert.True(CObj(quantity.Style).ForeColor.IsEmpty)

        ' The data set, cells and their colours included, comes back whole from serialization.
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter, ms As New IO.MemoryStream
        ' The stream is rewound before reading back. The copy's colours are compared by value with
        ' the originals.
        bf.Serialize(ms, pt.DataSet)
        ms.Position = 0
        Dim copy As CellSet = CType(bf.Deserialize(ms), DataSet).CellSets(0)
        Assert.Equal("2,535.00", copy.Cells(0).FormattedValue)
        Assert.Equal(fore, CObj(copy.Cells(0).Style).ForeColor)
        Assert.Equal(back, CObj(copy.Cells(1).Style).BackColor)

        ' A row axis that holds a collection not filled yet is read from the first level.
        pt = Pivot(setUp:=Sub(p) p.RowDimensionTree.MemberSet.Add(New MemberCollection))
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
    End Sub

    <Fact>
    Public Sub FirstViewWithBeforetotalPutsTotalsFirst()
        ' Beforetotal is set on both axes before InitePivotTable.
        Dim pt As PivotTable = Pivot(setUp:=Sub(p)
                                                p.RowDimensionTree.Dimensions(0).Beforetotal = True
                                                p.ColDimensionTree.Dimensions(0).Beforetotal = True
                                            End Sub)
        Assert.Equal("Total,Bikes,Accessories,Clothing", RowTree(pt))
        Assert.Equal("Total,2025,2026", Tree(pt.ColDimensionTree.MemberSet(0)))
        Assert.Equal("Total,Bikes,Accessories,Clothing", RowNames(pt))
        ' Totals move first on both axes: the Total row leads, and within each row the total pair
        ' (15480,162) comes before the years.
        Assert.Equal("15480,162,8460,90,7020,72|4800,81,2535,45,2265,36|5630,48,2755,24,2875,24|5050,33,3170,21,1880,12", Values(pt))
    End Sub

    <Fact>
    Public Sub ExpandShowsChildrenBeforeTheirSubtotal()
        Dim pt As PivotTable = Pivot()
        ' Expanding adds child rows ahead of the parent's own subtotal row. The subtotal is their
        ' sum: 250+920+1365=2535.
        Find(pt, "Bikes").Action = EnumAction.emExpand
        Refresh(pt)
        Assert.Equal("Bikes(Mountain Bikes,Road Bikes,Touring Bikes),Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal("Mountain Bikes,Road Bikes,Touring Bikes,Bikes,Accessories,Clothing,Total", RowNames(pt))
        Assert.Equal("250,9,310,9,560,18|920,18,530,9,1450,27|1365,18,1425,18,2790,36|" & FirstView, Values(pt))
    End Sub

    <Fact>
    Public Sub ShrinkHidesTheChildrenAgain()
        Dim pt As PivotTable = Pivot()
        Find(pt, "Bikes").Action = EnumAction.emExpand
        Refresh(pt)
        ' After a shrink, the cells match FirstView exactly, so the child rows leave no trace.
        Find(pt, "Bikes").Action = EnumAction.emShrink
        Refresh(pt)
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal(FirstView, Values(pt))
    End Sub

    <Fact>
    Public Sub DrillDownReadsOnlyTheMembersSubtreeAndDrillUpComesBack()
        Dim pt As PivotTable = Pivot()
        Dim bikes As Member = Find(pt, "Bikes")
        ' Bikes is pushed on the root member before the drill-down action is set. The cells then
        ' cover only Bikes' subtree, with the Bikes row last and no Total row, while the member
        ' tree still lists the other categories. Popping and then drilling up restores the first
        ' view.
        pt.RowDimensionTree.MemberSet.RootMember.Push(bikes)
        bikes.Action = EnumAction.emDrillDown
        Refresh(pt)
        Assert.Equal("Bikes(Mountain Bikes,Road Bikes,Touring Bikes),Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal("Mountain Bikes,Road Bikes,Touring Bikes,Bikes", RowNames(pt))
        Assert.Equal("250,9,310,9,560,18|920,18,530,9,1450,27|1365,18,1425,18,2790,36|2535,45,2265,36,4800,81", Values(pt))

        pt.RowDimensionTree.MemberSet.RootMember.Pop()
        bikes.Action = EnumAction.emDrillUp
        Refresh(pt)
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal(FirstView, Values(pt))
    End Sub

    <Fact>
    Public Sub FilterDimensionWithOneMemberSlicesTheCells()
        Dim pt As PivotTable = Pivot(setUp:=Sub(p)
                                                Dim c As Dimension = Channel()
                                                ' Only Online facts count. Clothing has none in the
                                                ' first year, so those cells are empty. Cells(12) is
                                                ' the first cell of the third row (2 rows × 6
                                                ' cells), and its formatted value is an empty
                                                ' string.
                                                c.FilterMembers.Add(NewMember("[Channel].[Channel].&[Online]"))
                                                p.FilterDimensions.Add(c)
                                            End Sub)
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal("1050,19,505,11,1555,30|1220,11,1015,9,2235,20|-,-,925,6,925,6|2270,30,2445,26,4715,56", Values(pt))
        Assert.Equal("", pt.DataSet.CellSets(0).Cells(12).FormattedValue)
    End Sub

    <Fact>
    Public Sub FilterDimensionWithTwoMembersSumsThem()
        Dim pt As PivotTable = Pivot(setUp:=Sub(p)
                                                Dim c As Dimension = Channel()
                                                ' The cells hold the sum over both channels, e.g.
                                                ' Bikes' first-year amount is 1795, against 1050 for
                                                ' Online alone.
                                                c.FilterMembers.Add(NewMember("[Channel].[Channel].&[Store]"))
                                                c.FilterMembers.Add(NewMember("[Channel].[Channel].&[Online]"))
                                                p.FilterDimensions.Add(c)
                                            End Sub)
        Assert.Equal("1795,30,1530,26,3325,56|2645,23,1445,13,4090,36|455,3,1880,12,2335,15|4895,56,4855,51,9750,107", Values(pt))
    End Sub

    <Fact>
    Public Sub FilterMembersOnRowsLeaveTotalsOfWhatIsLeft()
        ' Bikes whole and, of Accessories, Helmets only; Clothing goes.
        Dim pt As PivotTable = Pivot(setUp:=Sub(p)
                                                ' The filter members are on different levels.
                                                ' Accessories stays as the ancestor of Helmets, and
                                                ' its row totals Helmets only (1230). Clothing drops
                                                ' out, and Total becomes 2535+1230=3765.
                                                Dim d As Dimension = p.RowDimensionTree.Dimensions(0)
                                                d.FilterMembers.Add(NewMember("[Product].[Product].&[Bikes]"))
                                                d.FilterMembers.Add(NewMember("[Product].[Product].&[Helmets]"))
                                            End Sub)
        Assert.Equal("Bikes,Accessories,Total", RowTree(pt))
        Assert.Equal("2535,45,2265,36,4800,81|1230,12,1290,12,2520,24|3765,57,3555,48,7320,105", Values(pt))
        ' Expanding Accessories shows only the filtered subcategory.
        Find(pt, "Accessories").Action = EnumAction.emExpand
        Refresh(pt)
        Assert.Equal("Bikes,Accessories(Helmets),Total", RowTree(pt))
    End Sub

    <Fact>
    Public Sub MeasuresOnRowsGiveOneBlockOfColumnsPerMeasure()
        ' Each row groups the cells by measure: amounts 2535,2265,4800, then quantities 45,36,81.
        ' So Cells(3) is the first Quantity cell.
        Dim pt As PivotTable = Pivot(setUp:=Sub(p) p.MeasuresPosition = EnumMeasuresPosition.emRow)
        Assert.Equal(3, pt.DataSet.CellSets(0).ColumnCount)
        Assert.Equal("2535,2265,4800,45,36,81|2755,2875,5630,24,24,48|3170,1880,5050,21,12,33|8460,7020,15480,90,72,162", Values(pt))
        Assert.Equal("Quantity", pt.DataSet.CellSets(0).Cells(3).Measure.Name)

        ' With no measures the query has no Pages axis: one block of the default measure, shown as text.
        pt = Pivot(setUp:=Sub(p) p.DataSet.CellSets(0).Measures.Clear())
        Assert.Equal("2535,2265,4800|2755,2875,5630|3170,1880,5050|8460,7020,15480", Values(pt))
        Dim grid As Table = New DisplayCellSetTable(pt.DataSet.CellSets(0), New ePivotTableControl With {.PivotTable = pt}).ToTable()
        Assert.Equal(pt.DataSet.CellSets(0).Cells(4).FormattedValue, CType(grid.Rows(1).Cells(1).Controls(0), Literal).Text)
    End Sub

    <Fact>
    Public Sub ChildDimensionOpensUnderALastLevelMember()
        Dim rows As Dimension = Product()
        ' Mountain Bikes is on Product's last level, so expanding it opens the Channel members
        ' beneath it. Those rows sum to its subtotal: 65+185=250, with Online empty in the first
        ' year.
        rows.Child = Channel()
        Dim pt As PivotTable = Pivot(rows)
        Assert.Equal("Bikes,Accessories,Clothing,Total", RowTree(pt))
        Find(pt, "Bikes").Action = EnumAction.emExpand
        Refresh(pt)
        Find(pt, "Mountain Bikes").Action = EnumAction.emExpand
        Refresh(pt)
        Assert.Equal("Bikes(Mountain Bikes(Store,Online,Reseller),Road Bikes,Touring Bikes),Accessories,Clothing,Total", RowTree(pt))
        Assert.Equal("Store,Online,Reseller,Mountain Bikes,Road Bikes,Touring Bikes,Bikes,Accessories,Clothing,Total", RowNames(pt))
        Assert.Equal("65,2,55,1,120,3|-,-,255,8,255,8|185,7,-,-,185,7|250,9,310,9,560,18|920,18,530,9,1450,27|1365,18,1425,18,2790,36|" & FirstView, Values(pt))
    End Sub

    <Fact>
    Public Sub ShowEmptyRowsKeepsAMemberWithoutFacts()
        Dim pt As PivotTable = Pivot()
        ' Caps has no facts and is left out until ShowEmptyRows is set. It then gets a row of
        ' empty cells, and Clothing's subtotal stays 3170, Jerseys' value alone.
        Find(pt, "Clothing").Action = EnumAction.emExpand
        Refresh(pt)
        Assert.Equal("Bikes,Accessories,Clothing(Jerseys),Total", RowTree(pt))
        pt.ShowEmptyRows = True
        Refresh(pt)
        Assert.Equal("Bikes,Accessories,Clothing(Jerseys,Caps),Total", RowTree(pt))
        Assert.Equal("Bikes,Accessories,Jerseys,Caps,Clothing,Total", RowNames(pt))
        Assert.Equal("2535,45,2265,36,4800,81|2755,24,2875,24,5630,48|3170,21,1880,12,5050,33|-,-,-,-,-,-|3170,21,1880,12,5050,33|8460,90,7020,72,15480,162", Values(pt))
    End Sub

End Class
