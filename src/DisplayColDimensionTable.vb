' Builds the column-header block for one member collection of the column dimension tree. The block
' is a title row, then one table row per member depth holding member, total and subtotal cells,
' then an optional row of measure cells. CreateColDimensionTable recurses through Children and
' places each member on row Depth-1, adding rows as deeper members appear. ToTable then removes
' null rows with mdlTable.DeleteNullRow, measures the column count and repeats the measures under
' that width. The image URL properties must be set before ToTable, because they are passed to
' every member cell.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayColDimensionTable

    Private _mems As MemberCollection
    Private _Measures As MeasureCollection
    Private _ept As SysaLio.Pivot.ePivotTableControl
    ''' <summary>
    ''' Reaches only the top-level recursion call, where it gives those member cells the drill-up
    ''' image URL.
    ''' </summary>
    Private _RootFlag As Boolean

    Sub New(ByRef mems As MemberCollection, ByRef Measures As MeasureCollection, ByRef ept As SysaLio.Pivot.ePivotTableControl, ByVal RootFlag As Boolean)
        MyBase.New()
        Me._mems = mems
        Me._Measures = Measures
        Me._ept = ept
        Me._RootFlag = RootFlag
    End Sub

    Function ToTable() As Table
        Dim MaxColumnCount As Integer
        Dim objTitleTable As Table
        Dim objTable As Table
        Dim objMeasuresTable As Table

        Dim objTitle As New DisplayDimensionsTitle(Me._ept, Me._ept.PivotTable.ColDimensionTree.MemberSet, Me._mems, Me._ept.ColDimensionTitleCssClass)
        objTitleTable = objTitle.ToTable

        objTable = New Table
        Me.CreateColDimensionTable(Me._mems, objTable, Nothing, Me._RootFlag)
        mdlTable.DeleteNullRow(objTable)
        ' Taken before the measures row is joined, so it counts member columns only.
        MaxColumnCount = mdlTable.TableColumns(objTable)

        If Me._Measures IsNot Nothing AndAlso Me._Measures.Count > 0 Then
            ' The quotient is how many times the whole measure set repeats. For example, 6 columns
            ' and 2 measures give 3 repeats.
            objMeasuresTable = Me.CreateMeasuresTable(Me._Measures, MaxColumnCount / Me._Measures.Count)
            objTable = mdlTable.JoinTable(objTable, objMeasuresTable, EnumJoinType.emRow)
        End If
        ' The title row is inserted at index 0 only after the member and measure rows exist. Its
        ' single cell spans MaxColumnCount columns and holds the title table.
        objTable.Rows.AddAt(0, New TableRow)
        objTable.Rows(0).Cells.Add(New TableCell)
        objTable.Rows(0).Cells(0).ColumnSpan = MaxColumnCount
        objTable.Rows(0).Cells(0).CssClass = Me._ept.ColDimensionTitlePanCssClass
        objTable.Rows(0).Cells(0).Controls.Add(objTitleTable)

        Return objTable
    End Function

    ''' <summary>
    ''' Adds mems and all their descendants to t. Nested calls pass only mems, t and the parent, so
    ''' RootFlag is False below the top level.
    ''' </summary>
    Private Sub CreateColDimensionTable(ByRef mems As MemberCollection, ByRef t As Table, Optional ByRef ParentMember As Member = Nothing, Optional ByVal RootFlag As Boolean = False)
        Dim objDCDM As New DisplayCell_DimensionMember
        Dim objMem As Member
        Dim eImageURL As String = ""
        If RootFlag Then eImageURL = Me._ept.PivotTable.DrillUpImageURL

        If mems.Count > 0 Then
            ' Rows are appended until t has Depth rows, so a member at depth d always lands on row
            ' index d-1.
            Do While mems(0).Depth > t.Rows.Count
                t.Rows.Add(New TableRow)
            Loop

            Dim objCell As TableCell
            ' --首先添加合计节点
            If Me._mems.Dimension.Beforetotal AndAlso ParentMember IsNot Nothing Then
                objCell = objDCDM.GetColDimensionMemberSubTotalCell(ParentMember, Me._ept, Me._Measures)
                t.Rows(mems(0).Depth - 1).Cells.Add(objCell)
            End If

            ' --添加子节点
            For Each objMem In mems
                ' A member whose UniqueName equals TotalTitle gets a total cell instead of a
                ' member cell.
                If objMem.UniqueName = Me._ept.PivotTable.TotalTitle Then
                    objCell = objDCDM.GetColDimensionMemberTotalCell(objMem, Me._ept, Me._Measures)
                Else
                    objCell = objDCDM.GetColDimensionMemberCell(objMem, Me._ept, Me._Measures, Me.ShrinkImageURL, Me.ExpandImageURL, mems, eImageURL)
                End If
                t.Rows(objMem.Depth - 1).Cells.Add(objCell)
                ' Descendants are added before the next sibling, so cells on every row stay in
                ' tree order.
                Me.CreateColDimensionTable(objMem.Children, t, objMem)
            Next

            ' --末尾添加合计节点
            If Me._mems.Dimension.Beforetotal = False AndAlso ParentMember IsNot Nothing Then
                objCell = objDCDM.GetColDimensionMemberSubTotalCell(ParentMember, Me._ept, Me._Measures)
                t.Rows(mems(0).Depth - 1).Cells.Add(objCell)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Builds a single row holding every measure cell, repeated RepeatCount times. A RepeatCount of
    ''' 0 leaves the row empty.
    ''' </summary>
    Private Function CreateMeasuresTable(ByRef objMeasures As MeasureCollection, ByVal RepeatCount As Integer) As Table
        Dim objTable As New Table
        Dim objCell As New DisplayCell_Measure
        Dim ObjMeasure As Measure
        objTable.Rows.Add(New TableRow)

        For i As Integer = 1 To RepeatCount
            For Each ObjMeasure In objMeasures
                objTable.Rows(0).Cells.Add(objCell.GetMeasureCell(ObjMeasure, Me._ept))
            Next
        Next

        Return objTable
    End Function


    Public Property ExpandImageURL() As String
    Public Property ShrinkImageURL() As String

End Class
