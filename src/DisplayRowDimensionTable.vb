' Builds the row-header block for one member collection of the row dimension tree. The block is a
' title row followed by member, total and subtotal cells, with an optional column of measure
' cells. CreateRowDimensionTable recurses through Children and opens a new row after each leaf, so
' a member's cell shares the row of its first descendant. In single-column mode, each member
' instead gets its own row. ToTable then trims the trailing empty row, joins the measures beside
' the members and widens the title row to the final width. The image URL properties must be set
' before ToTable.
Imports System.Web.UI.WebControls

Friend NotInheritable Class DisplayRowDimensionTable

    Private _mems As MemberCollection
    Private _Measures As MeasureCollection
    Private _ept As SysaLio.Pivot.ePivotTableControl
    Private _RootFlag As Boolean, _SingleColumn As Boolean, _FirstDimension As Boolean

    Sub New(ByRef mems As MemberCollection, ByRef Measures As MeasureCollection, ByRef ept As SysaLio.Pivot.ePivotTableControl, _
        ByVal RootFlag As Boolean, ByVal FirstDimension As Boolean)
        MyBase.New()
        Me._mems = mems
        Me._Measures = Measures
        Me._ept = ept
        Me._RootFlag = RootFlag
        ' Read from the dimension of the first member's root members. It stays False for an empty
        ' collection.
        If Me._mems.Count > 0 Then Me._SingleColumn = Me._mems(0).GetRootMembers.Dimension.SingleColumn
        Me._FirstDimension = FirstDimension
    End Sub

    Function ToTable() As Table
        Dim objTitleTable As Table
        Dim objTable As Table
        Dim objTitle As DisplayDimensionsTitle
        Dim objMeasuresTable As Table

        ' --生成标题
        If Me._FirstDimension Then
            objTitle = New DisplayDimensionsTitle(Me._ept, Me._ept.PivotTable.RowDimensionTree.MemberSet, Me._mems, Me._ept.FirstRowDimensionTitleCssClass)
        Else
            objTitle = New DisplayDimensionsTitle(Me._ept, Me._ept.PivotTable.RowDimensionTree.MemberSet, Me._mems, Me._ept.RowDimensionTitleCssClass)
        End If
        objTitleTable = objTitle.ToTable

        ' --生成成员
        objTable = New Table
        Me.CreateRowDimensionTable(Me._mems, objTable, Nothing, Me._RootFlag)
        ' The recursion always leaves one empty row after the last leaf, and it is removed here.
        If objTable.Rows.Count > 0 Then objTable.Rows.RemoveAt(objTable.Rows.Count - 1)
        If Me._Measures IsNot Nothing AndAlso Me._Measures.Count > 0 Then
            ' The measures table has one row per measure for each member row. For example, 4 rows
            ' and 2 measures give 8 rows, joined beside the member table.
            objMeasuresTable = Me.CreateMeasuresTable(Me._Measures, objTable.Rows.Count)
            objTable = mdlTable.JoinTable(objTable, objMeasuresTable, EnumJoinType.emCol)
        End If

        ' --则添加一列，用于数据表合并
        objTitleTable.Rows(0).Cells(objTitleTable.Rows(0).Cells.Count - 1).ColumnSpan = mdlTable.TableColumns(objTable) - mdlTable.TableColumns(objTitleTable) + 1
        ' With measures, one column of that span goes to an extra cell styled DataRegionCssClass.
        If objMeasuresTable IsNot Nothing Then
            With objTitleTable.Rows(0).Cells(objTitleTable.Rows(0).Cells.Count - 1)
                .ColumnSpan -= 1
            End With
            objTitleTable.Rows(0).Cells.Add(New TableCell)
            objTitleTable.Rows(0).Cells(objTitleTable.Rows(0).Cells.Count - 1).CssClass = Me._ept.DataRegionCssClass
        End If

        ' Inserting the title row at index 0 places it above the member rows.
        objTable.Rows.AddAt(0, objTitleTable.Rows(0))

        Return objTable
    End Function

    ''' <summary>
    ''' Each call appends cells to the current last row of t. Nested calls leave RootFlag False.
    ''' </summary>
    Private Sub CreateRowDimensionTable(ByRef mems As MemberCollection, ByRef t As Table, Optional ByRef ParentMember As Member = Nothing, Optional ByVal RootFlag As Boolean = False)
        Dim objDCDM As New DisplayCell_DimensionMember
        Dim objMem As Member

        Dim eImageURL As String = ""
        If RootFlag Then eImageURL = Me._ept.PivotTable.DrillUpImageURL

        ' A new row starts for an empty child list, which marks the end of a leaf, or for the very
        ' first call. In single-column mode, every non-empty list also starts a row.
        If mems.Count = 0 Or t.Rows.Count = 0 Then
            t.Rows.Add(New TableRow)
        ElseIf mems.Count > 0 And Me._SingleColumn = True Then
            t.Rows.Add(New TableRow)
        End If

        If mems.Count > 0 Then
            Dim objCell As TableCell
            ' --首先添加合计节点
            If Me._SingleColumn = False And Me._mems.Dimension.Beforetotal AndAlso ParentMember IsNot Nothing Then
                objCell = objDCDM.GetRowDimensionMemberSubTotalCell(ParentMember, Me._ept, Me._Measures)
                t.Rows(t.Rows.Count - 1).Cells.Add(objCell)
                t.Rows.Add(New TableRow)
            End If

            ' --添加子节点
            For Each objMem In mems
                If objMem.UniqueName = Me._ept.PivotTable.TotalTitle Then
                    objCell = objDCDM.GetRowDimensionMemberTotalCell(objMem, Me._ept, Me._Measures)
                Else
                    objCell = objDCDM.GetRowDimensionMemberCell(objMem, Me._ept, Me._Measures, Me.ShrinkImageURL, Me.ExpandImageURL, mems, eImageURL, Me._SingleColumn)
                End If
                t.Rows(t.Rows.Count - 1).Cells.Add(objCell)
                ' The recursion fills the current row with the first descendant's cells before the
                ' next sibling is added.
                Me.CreateRowDimensionTable(objMem.Children, t, objMem)
            Next

            ' --末尾添加合计节点
            If Me._SingleColumn = False And Me._mems.Dimension.Beforetotal = False AndAlso ParentMember IsNot Nothing Then
                objCell = objDCDM.GetRowDimensionMemberSubTotalCell(ParentMember, Me._ept, Me._Measures)
                t.Rows(t.Rows.Count - 1).Cells.Add(objCell)
                t.Rows.Add(New TableRow)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds RepeatCount groups of one-cell rows, with one row per measure in each group. A
    ''' RepeatCount of 0 gives an empty table.
    ''' </summary>
    Private Function CreateMeasuresTable(ByRef objMeasures As MeasureCollection, ByVal RepeatCount As Integer) As Table
        Dim objTable As New Table
        Dim objCell As New DisplayCell_Measure
        Dim ObjMeasure As Measure
        Dim objRow As TableRow

        For i As Integer = 1 To RepeatCount
            For Each ObjMeasure In objMeasures
                objRow = New TableRow
                objRow.Cells.Add(objCell.GetMeasureCell(ObjMeasure, Me._ept))
                objTable.Rows.Add(objRow)
            Next
        Next

        Return objTable
    End Function

    Public Property ExpandImageURL() As String
    Public Property ShrinkImageURL() As String

End Class
