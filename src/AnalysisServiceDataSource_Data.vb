''' <summary>
''' Refreshes a pivot table model from an Analysis Services cube by building MDX text, running it
''' over ADOMD and turning the result axes and cells back into the model's member trees and cell
''' sets. Refresh is the entry point: for each selected pair of row and column dimension slots it
''' creates a subcube from the slot filters, runs two cell-set queries built by GetCellSetMDX, hands
''' both results to FillData and then drops the subcube, all on one connection opened from the data
''' source. The query builders share the pivot table's filter dimensions, dimension chains and
''' current-member state, and the calculated filter members declared in the With clause must carry
''' the same names that the Where clause references. On the way back, AxisToMembers and
''' DimensionToMembers rebuild member hierarchies from axis positions, and CreateCellSet flattens
''' the data cells into the model's cell set for that slot.
''' </summary>
Friend NotInheritable Class AnalysisServiceDataSource_Data

	''' <summary>
	''' Pivot model that is both read to build queries and written back with members and cells; the
	''' data source supplies connections, colour flags and extra With text.
	''' </summary>
	Private _ept As PivotTable
	Private _ds As AnalysisServiceDataSource
	Private _CubeName As String

	''' <summary>
	''' CubeName goes between square brackets in every query and subcube statement, so it is
	''' expected without its own brackets.
	''' </summary>
	Public Sub New(ByRef ept As PivotTable, ByRef ds As AnalysisServiceDataSource, ByVal CubeName As String)

		_ept = ept
		_ds = ds
		_CubeName = CubeName

	End Sub

	''' <summary>
	''' Runs one subcube, query and fill cycle per selected row and column slot pair; the slot pair
	''' also picks the cell set, at index row times the column dimension count plus column.
	''' </summary>
	Public Sub Refresh()

		Dim cmd As Microsoft.AnalysisServices.AdomdClient.AdomdCommand
		Dim cmdSubCube As Microsoft.AnalysisServices.AdomdClient.AdomdCommand
		Dim cmdData As Microsoft.AnalysisServices.AdomdClient.AdomdCommand
		Dim cmdDropSubCube As Microsoft.AnalysisServices.AdomdClient.AdomdCommand
		Dim selColIndex, selRowIndex As Integer
		Dim selColIndexEnd, selRowIndexEnd As Integer
		Dim mdxCst As String
		Dim mdxCstData As String
		Dim mdxSubCube As String
		Dim mdxDropSubCube As String
		Dim cst, cstData As Microsoft.AnalysisServices.AdomdClient.CellSet

        Dim i, j As Integer

		' With no current member every row dimension slot is refreshed; with one, only the slot
		' GetMembersIndex returns, so a drill on one member touches a single slot pair.
		If _ept.RowDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			selRowIndex = 0
			selRowIndexEnd = _ept.RowDimensionTree.Dimensions.Count - 1
		Else
            selRowIndex = _ept.RowDimensionTree.MemberSet.RootMember.GetMembersIndex(_ept.RowDimensionTree.MemberSet)
			selRowIndexEnd = selRowIndex
		End If
		If _ept.ColDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			selColIndex = 0
			selColIndexEnd = _ept.ColDimensionTree.Dimensions.Count - 1
		Else
            selColIndex = _ept.ColDimensionTree.MemberSet.RootMember.GetMembersIndex(_ept.ColDimensionTree.MemberSet)
			selColIndexEnd = selColIndex
		End If

        Dim cn As Object

		cn = _ds.Open

		' A failure in any pair still closes the connection, and the subcube ends with it.
		Try
			For i = selRowIndex To selRowIndexEnd
				For j = selColIndex To selColIndexEnd

					' The subcube must exist before both cell-set queries so they see the cube
					' narrowed to the slot filters, and it is dropped before the next pair creates
					' its own under the same cube name.
					mdxSubCube = GetCreateSubCubeMDX(_ept, i, j)
					cmdSubCube = New Microsoft.AnalysisServices.AdomdClient.AdomdCommand(mdxSubCube, cn)
					cmdSubCube.ExecuteNonQuery()

					' The first query keeps parents ahead of their children, which
					' DimensionToMembers relies on to find children by greater level depth; the
					' member trees come from this result.
					mdxCst = GetCellSetMDX(_ept, i, j, False)
					cmd = New Microsoft.AnalysisServices.AdomdClient.AdomdCommand(mdxCst, cn)
					cst = cmd.ExecuteCellSet()

					' The second query may add post ordering, putting totals after their children
					' for dimensions that are not Beforetotal; only its cells are used.
					mdxCstData = GetCellSetMDX(_ept, i, j, True)
					cmdData = New Microsoft.AnalysisServices.AdomdClient.AdomdCommand(mdxCstData, cn)
					cstData = cmdData.ExecuteCellSet()

					FillData(cst, _ept, i, j, cstData)

					mdxDropSubCube = GetDropSubCubeMDX()
					cmdDropSubCube = New Microsoft.AnalysisServices.AdomdClient.AdomdCommand(mdxDropSubCube, cn)
					cmdDropSubCube.ExecuteNonQuery()

					cmd = Nothing
					cst = Nothing
					cmdData = Nothing
					cstData = Nothing
					cmdSubCube = Nothing
					cmdDropSubCube = Nothing
				Next
			Next
		Finally
			_ds.Close(cn)
		End Try
	End Sub

#Region "MDX Query"

	''' <summary>
	''' Builds the Select for one slot pair: rows and columns each become the union of positions
	''' from GetAxisMDX, intersected by Exists with the slot filter set and ordered by Hierarchize,
	''' with measures on Pages and the filter tuple in Where.
	''' </summary>
	Private Function GetCellSetMDX(ByRef ept As PivotTable, ByVal row As Integer, ByVal col As Integer, ByVal blnData As Boolean) As String

		Dim strMDXFilter, strRow, strCol, strMeasures, strPreMem As String
		Dim colMems, rowMems As MemberCollection
		Dim colDim, rowDim As Dimension
        Dim pos As Integer
        Dim mdx As String = ""
		Dim ResultMembers As String = ""

		strPreMem = ""
		strCol = ""
		' Without a current member the whole slot collection and its root dimension are used;
		' otherwise the axis holds only the current member and rowDim stays Nothing, so GetAxisMDX
		' skips the root-dimension block and only expands that member under its ancestor prefix.
		If ept.RowDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			rowMems = ept.RowDimensionTree.MemberSet(row)
			rowDim = ept.RowDimensionTree.Dimensions(row)
		Else
			rowMems = ept.RowDimensionTree.MemberSet.RootMember.CurrentMember.ParentMembers.Clone
			rowMems.Clear()
			rowMems.Add(ept.RowDimensionTree.MemberSet.RootMember.CurrentMember)
			strPreMem = GetMdxPreDimension(rowMems(0))
		End If

		If ept.ColDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			colMems = ept.ColDimensionTree.MemberSet(col)
			colDim = ept.ColDimensionTree.Dimensions(col)
		Else
			' Same choice for columns; strCol briefly holds the ancestor prefix and must be read
			' by GetAxisMDX before it is overwritten with the full column axis.
			colMems = ept.ColDimensionTree.MemberSet.RootMember.CurrentMember.ParentMembers.Clone
			colMems.Clear()
			colMems.Add(ept.ColDimensionTree.MemberSet.RootMember.CurrentMember)
			strCol = GetMdxPreDimension(colMems(0))

		End If
		ResultMembers = GetMembersMDX()

		' For example "Hierarchize(Distinct(Exists(S,F)),post)" when data is requested for a
		' dimension that is not Beforetotal, else "Hierarchize(Distinct(Exists(S,F)))"; Distinct
		' collapses tuples that the recursive union produces twice.
		strRow = "Hierarchize(Distinct(Exists(" & GetAxisMDX(rowDim, rowMems, strPreMem) & "," & GetAxisFilterMDX(ept.RowDimensionTree.Dimensions(row)) & "))"
		strRow &= IIf(Not ept.RowDimensionTree.Dimensions(row).Beforetotal And blnData, ",post", "") & ")"
		If Not _ept.ShowEmptyRows Then strRow = " Non Empty " & strRow

		strCol = "Hierarchize(Distinct(Exists(" & GetAxisMDX(colDim, colMems, strCol) & "," & GetAxisFilterMDX(ept.ColDimensionTree.Dimensions(col)) & "))"
		strCol &= IIf(Not ept.ColDimensionTree.Dimensions(col).Beforetotal And blnData, ",post", "") & ")"
		If Not _ept.ShowEmptyCols Then strCol = " Non Empty " & strCol

		strMDXFilter = GetFilterMDX()
		' Slot pairs are numbered row by row: with 3 column dimensions, row slot 1 and column slot
		' 2 give cell set 5.
		pos = row * ept.ColDimensionTree.Dimensions.Count + col
		If ept.DataSet.CellSets(pos).Measures.Count > 0 Then
			strMeasures = "," & GetMeasuresMDX(ept.DataSet.CellSets(pos).Measures) & " on Pages"
		Else
			strMeasures = ""
		End If

		' The With block is written when either the data source adds text or any filter dimension
		' needs a summed calculated member.
		If ResultMembers <> "" Or _ds.SubMDXForWith <> "" Then
			mdx &= "With " & vbCrLf & _ds.SubMDXForWith & vbCrLf & ResultMembers & vbCrLf
		End If
		mdx &= " Select " & strRow & " on rows,"
		mdx &= vbCrLf & strCol & " on columns " & vbCrLf & strMeasures
		mdx &= vbCrLf & " From [" & _CubeName & "]" & vbCrLf
		If strMDXFilter <> "" Then mdx &= "Where (" & strMDXFilter & ")" & vbCrLf
		' FORE_COLOR and BACK_COLOR are requested here because ASCellToeptCell reads them from
		' each cell's properties.
		mdx &= "CELL PROPERTIES VALUE, FORMATTED_VALUE, FORE_COLOR, BACK_COLOR" & vbCrLf
		Return mdx

	End Function

	''' <summary>
	''' Narrows the cube to the crossjoined filter sets of the row and column dimension chains; it
	''' is always built from the full slot dimensions, even when only a current member is being
	''' expanded.
	''' </summary>
	Private Function GetCreateSubCubeMDX(ByRef ept As PivotTable, ByVal row As Integer, ByVal col As Integer) As String
		Dim mdx As String = ""

		mdx &= "Create SubCube [" & _CubeName & "] as " & vbCrLf
		mdx &= "Select " & vbCrLf
		mdx &= GetAxisFilterMDX(ept.RowDimensionTree.Dimensions(row)) & " on rows " & vbCrLf
		mdx &= "," & GetAxisFilterMDX(ept.ColDimensionTree.Dimensions(col)) & " on columns " & vbCrLf
		mdx &= "From [" & _CubeName & "]" & vbCrLf
		Return mdx

	End Function
	Private Function GetDropSubCubeMDX() As String
		Return "Drop SubCube [" & _CubeName & "]" & vbCrLf
	End Function

	''' <summary>
	''' Declares one calculated member per filter dimension with two or more filter members, named
	''' by GetDimensionFilterMDX, so that GetFilterMDX can put a single member per dimension into
	''' the Where tuple.
	''' </summary>
	Private Function GetMembersMDX() As String
		Dim mdx As String = ""
		Dim d As Dimension
		For Each d In _ept.FilterDimensions
			If d.FilterMembers.Count > 1 Then
				mdx &= "Member " & GetDimensionFilterMDX(d) & " as '" & GetMemberMDX(d.FilterMembers) & "'" & vbCrLf
			End If
		Next
		Return mdx
	End Function

	''' <summary>
	''' Joins unique names with commas, for example "Sum({a,b})" for two members; a single member
	''' comes back bare and an empty collection gives an empty string.
	''' </summary>
	Private Function GetMemberMDX(ByRef objMembers As MemberCollection) As String
		Dim mdx As String = ""
		Dim m As Member
		For Each m In objMembers
			mdx = mdx & m.UniqueName & ","
		Next
		If mdx <> "" Then mdx = Left(mdx, mdx.Length - 1)
		If objMembers.Count > 1 Then
			mdx = "Sum({" & mdx & "})"
		End If
		Return mdx
	End Function

	''' <summary>
	''' Recursive union builder for one axis: optionally the root block (first-level members of the
	''' root dimension crossjoined with the All member of each child dimension, plus a total tuple
	''' when Total is set), then for each qualifying member its own position, its expanded position
	''' and, recursively, its children.
	''' </summary>
	Private Function GetAxisMDX(ByRef objRootDim As Dimension, ByRef objMems As MemberCollection, ByVal mdxPreDimension As String) As String
		Dim mdx As String = ""		'Recursive function
		Dim mdxPre, mdxMember, mdxPreDim As String
		Dim mem As Member
		Dim child As Dimension

		mdxMember = ""
		mdxPre = ""

		' The root block is added only when the collection belongs to the root dimension or to
		' none, so recursion into another dimension's children does not repeat it.
		If (Not objRootDim Is Nothing) AndAlso (objMems.Dimension Is Nothing OrElse objMems.Dimension.ID = objRootDim.ID) Then
			'rootDimension
			mdxMember = GetFirstDimensionLevelMembersMDX(objRootDim)
			If objRootDim.Total Then mdxPre = "{" & GetDimensionAllMemberMDX(objRootDim) & "}"
			child = objRootDim.Child
			Do Until child Is Nothing
				mdxMember = mdxMember & "*{" & GetDimensionAllMemberMDX(child) & "}"
				If objRootDim.Total Then mdxPre = mdxPre & "*{" & GetDimensionAllMemberMDX(child) & "}"
				child = child.Child
			Loop

			mdx = mdx & mdxMember
			If objRootDim.Total Then
				mdx = mdx & "+" & mdxPre
			End If
		End If

		For Each mem In objMems
			' And binds tighter than Or here, so this reads as children present with action
			' emNoSet, or action emExpand, or action emDrillDown.
			If mem.Children.Count > 0 And mem.Action = EnumAction.emNoSet Or mem.Action = EnumAction.emExpand Or mem.Action = EnumAction.emDrillDown Then
				mdxMember = GetPositionMDX(mem, objMems, mdxPreDimension, False)
				If mdx <> "" Then mdx &= "+"
				mdx &= mdxMember

				mdxMember = GetPositionMDX(mem, objMems, mdxPreDimension, True)
				If mdx <> "" Then mdx &= "+"

				mdx &= mdxMember

				'children
				If mem.Children.Count > 0 Then
					' When the children live in another dimension the parent joins the prefix, for
					' example "{a}" becoming "{a}*{b}", so child tuples keep their outer members.
					If mem.Children.Dimension IsNot objMems.Dimension Then
						mdxPreDim = IIf(mdxPreDimension = "", "", mdxPreDimension & "*") & "{" & mem.UniqueName & "}"
					Else
						mdxPreDim = mdxPreDimension
					End If
					mdxMember = GetAxisMDX(objRootDim, mem.Children, mdxPreDim)
					If mdxMember <> "" Then
						If mdx <> "" Then mdx &= "+"
						mdx &= mdxMember
					End If
				End If
			End If
		Next

		Return mdx
	End Function

	''' <summary>
	''' Builds one crossjoin tuple set for a member across its dimension chain, starting from the
	''' ancestor prefix: the member's own dimension gives the member or its descendants one level
	''' down, the dimension right after a fully expanded member gives its first-level members, and
	''' all later dimensions give their All member.
	''' </summary>
	Private Function GetPositionMDX(ByRef mem As Member, ByRef mems As MemberCollection, ByVal mdxPreDimension As String, Optional ByVal blnChildren As Boolean = True) As String
		'Recursive function
		Dim blnLoadDimension As Boolean
		Dim mdx As String
		Dim rootDimension As Dimension
		'Start to load dimension memers from
		mdx = mdxPreDimension
		rootDimension = mems.Dimension
		blnLoadDimension = False

		Do Until rootDimension Is Nothing

			If mdx <> "" Then mdx = mdx & "*"

			If rootDimension.ID = mems.Dimension.ID Then

				' A member with no dimension child or on the last level is taken as is and marks
				' the next dimension for loading; for example, on the last level of dimension A
				' with child B and blnChildren true this yields "{m}*{first level of B}".
				If Not mem.HasDimensionChild Or rootDimension.Levels(rootDimension.Levels.Count - 1).ID = mems.Level.ID Then

					'If the last level
					mdx &= "{" & mem.UniqueName & "}"
					blnLoadDimension = True
				ElseIf blnChildren = True Then
					' This branch is reached only when the member has a dimension child and its
					' level is not the last, so the next level index stays in range.
					mdx &= "{Descendants(" & mem.UniqueName & ",[" & rootDimension.Name & "].[" & rootDimension.Hierarchy & "].[" & rootDimension.Levels(rootDimension.Levels.IndexOf(mems.Level) + 1).Name & "])}"
				Else
					mdx &= "{" & mem.UniqueName & "}"
				End If

			ElseIf blnLoadDimension And blnChildren = True Then

                mdx &= GetFirstDimensionLevelMembersMDX(rootDimension)
                ' Clearing the flag limits first-level loading to the dimension directly after the
                ' expanded one; further dimensions get their All member.
                blnLoadDimension = False

            Else

                mdx &= "{" & GetDimensionAllMemberMDX(rootDimension) & "}"

			End If

            rootDimension = rootDimension.Child

        Loop
		Return mdx

    End Function

    ''' <summary>
    ''' Walks up from a member and returns one ancestor per enclosing dimension, outermost first,
    ''' joined by "*"; for a member in C under b2 of B under a1 of A it returns "{a1}*{b2}", and the
    ''' member itself is left out.
    ''' </summary>
    Private Function GetMdxPreDimension(ByVal mem As Member) As String
        Dim mdxPreDimension As String = ""
        Dim rootDimension As Dimension
        ' Pentru axa de rands si coloanee, mdx-urile au nevoie de membrii parinti ai unui membru pentru
        'a determina pozitionarea corecta in celulele rezultat.

        rootDimension = mem.ParentMembers.Dimension
        ' Reversing predimension
        Do Until mem Is Nothing OrElse rootDimension.Name <> mem.ParentMembers.Dimension.Name
            mem = mem.Parent
        Loop

        ' Each pass records the current ancestor and then climbs past every member of that same
        ' dimension, so only the nearest member of each outer dimension is kept.
        Do Until mem Is Nothing
            If mdxPreDimension <> "" Then
                mdxPreDimension = "*" & mdxPreDimension
            End If

            mdxPreDimension = "{" & mem.UniqueName & "}" & mdxPreDimension
            rootDimension = mem.ParentMembers.Dimension
            Do Until mem Is Nothing OrElse rootDimension.Name <> mem.ParentMembers.Dimension.Name
                mem = mem.Parent
            Loop
        Loop
        Return mdxPreDimension

    End Function

    ''' <summary>
    ''' Builds the Where tuple: the calculated [_Filter] member for dimensions with several filter
    ''' members, the one member when there is exactly one, and nothing when there are none.
    ''' </summary>
    Private Function GetFilterMDX() As String
        Dim [dim] As Dimension
        Dim mdxFilter As String = ""

        For Each [dim] In _ept.FilterDimensions
            If [dim].FilterMembers.Count > 1 Then
                mdxFilter &= GetDimensionFilterMDX([dim]) & ","
            ElseIf [dim].FilterMembers.Count = 1 Then
                mdxFilter &= [dim].FilterMembers(0).UniqueName & ","
            End If
        Next
        If mdxFilter <> "" Then
            mdxFilter = Left(mdxFilter, mdxFilter.Length - 1)
        End If
        Return mdxFilter
    End Function

    ''' <summary>
    ''' Crossjoins, along the dimension chain, each dimension's filter members or its All member
    ''' when none are set; for example, A filtered to a1 and a2 with an unfiltered child B gives
    ''' "{a1,a2}*{All of B}".
    ''' </summary>
    Private Function GetAxisFilterMDX(ByRef objRootDim As Dimension) As String

        'Recursive
        Dim RootDimension As Dimension
        Dim mem As Member
        Dim mdx, filter As String

        mdx = ""
        RootDimension = objRootDim

        Do Until RootDimension Is Nothing
            filter = ""
            If RootDimension.FilterMembers.Count > 0 Then
                For Each mem In RootDimension.FilterMembers
                    filter &= mem.UniqueName & ","

                Next
                filter = Left(filter, filter.Length - 1)
            Else
                filter &= RootDimension.AllMember.UniqueName
            End If
            mdx &= "{" & filter & "}" & "*"
            RootDimension = RootDimension.Child

        Loop

        mdx = Left(mdx, mdx.Length - 1)

        Return mdx

    End Function

    ''' <summary>
    ''' Gives "{[Measures].[x],[Measures].[y]}"; the only caller uses it just when at least one
    ''' measure exists.
    ''' </summary>
    Private Function GetMeasuresMDX(ByRef objMeasures As MeasureCollection) As String

        Dim mdx As String = ""
        Dim mem As Measure
        For Each mem In objMeasures
            mdx = mdx & "[Measures].[" & mem.Name & "],"
        Next
        If mdx <> "" Then mdx = Left(mdx, mdx.Length - 1)

        mdx = "{" & mdx & "}"

        Return mdx

    End Function

#End Region

#Region "FillData"

    ''' <summary>
    ''' Rows come from Axes(1) and columns from Axes(0) of the ordered member query, while cells
    ''' come from the second query; a whole slot collection is replaced, or only the current
    ''' member's children when one is being expanded.
    ''' </summary>
    Private Sub FillData(ByRef cst As Object, ByRef ept As PivotTable, ByVal row As Integer, ByVal col As Integer, ByRef cst_Data As Object)

		Dim rootMem As Member
		Dim mems As MemberCollection

		mems = AxisToMembers(cst.Axes(1), ept.RowDimensionTree.Dimensions(row), ept.RowDimensionTree.MemberSet.RootMember.CurrentMember)

		If ept.RowDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			ept.RowDimensionTree.MemberSet(row) = mems
		Else
			' The expanded member is located in the result by unique name, and nothing changes
			' when the result does not contain it.
			rootMem = mems.FindByUniqueName(ept.RowDimensionTree.MemberSet.RootMember.CurrentMember.UniqueName)
			If Not rootMem Is Nothing Then
				ept.RowDimensionTree.MemberSet.RootMember.CurrentMember.Children = rootMem.Children
			End If
		End If

		mems = AxisToMembers(cst.Axes(0), ept.ColDimensionTree.Dimensions(col), ept.ColDimensionTree.MemberSet.RootMember.CurrentMember)

		If ept.ColDimensionTree.MemberSet.RootMember.CurrentMember Is Nothing Then
			ept.ColDimensionTree.MemberSet(col) = mems
		Else
			rootMem = mems.FindByUniqueName(ept.ColDimensionTree.MemberSet.RootMember.CurrentMember.UniqueName)
			If Not rootMem Is Nothing Then
				ept.ColDimensionTree.MemberSet.RootMember.CurrentMember.Children = rootMem.Children
			End If

		End If
        ' The row index is passed on so FindRowDimensionMember searches the same row slot
        ' collection that was just replaced.
        CreateCellSet(ept.DataSet.CellSets(row * ept.ColDimensionTree.Dimensions.Count + col), cst_Data, row)

    End Sub


    ''' <summary>
    ''' Builds one member collection per hierarchy on the axis, walking the dimension chain in step
    ''' with the hierarchies, then nests each inner hierarchy's members under the outer member that
    ''' covers their axis position.
    ''' </summary>
    Private Function AxisToMembers(ByRef objAxis As Object, ByRef objRootDim As Dimension, ByRef RootMember As Member) As MemberCollection


        Dim h As Integer
        Dim [dim] As Dimension
        Dim RootMemberLevelDepth As Integer
        Dim mems(objAxis.Set.Hierarchies.Count - 1) As MemberCollection
        Dim lmemparent, lmem As Member

        [dim] = objRootDim

        If RootMember Is Nothing Then
            'Set root level depth
            RootMemberLevelDepth = 0
        Else
            ' Only the first hierarchy starts from the expanded member's level; later hierarchies
            ' start at level 0.
            RootMemberLevelDepth = RootMember.ParentMembers.Dimension.Levels.IndexOf(RootMember.ParentMembers.Level)
        End If

        For h = 0 To objAxis.Set.Hierarchies.Count - 1
            mems(h) = DimensionToMembers(objAxis, h, [dim], 0, Nothing, RootMemberLevelDepth)
            [dim] = [dim].Child
            RootMemberLevelDepth = 0
        Next

        ' Each inner member is placed under the outer member whose Tag covers its first position;
        ' the first child found starts a fresh collection cloned from the inner level and emptied,
        ' and the child then points back to it through ParentMembers.
        For h = 1 To UBound(mems)
            For Each lmem In mems(h)
                lmemparent = mems(h - 1).FindByTag(lmem.TagInt)
                If lmemparent.Children.Count = 0 Then
                    lmemparent.Children = mems(h).Clone
                    lmemparent.Children.Clear()
                End If
                lmemparent.Children.Add(lmem)
                lmem.ParentMembers = lmemparent.Children
            Next

        Next

        Return mems(0)

    End Function


    ''' <summary>
    ''' Reads axis positions from pos onward for hierarchy h and returns members at one level,
    ''' recursing for deeper levels; pos is ByRef, so a recursive call leaves it just past the
    ''' children it consumed.
    ''' </summary>
    Private Function DimensionToMembers(ByRef objAxis As Object, ByVal h As Integer, ByRef objDim As Dimension, Optional ByRef pos As Integer = 0, Optional ByRef Parent As Member = Nothing, Optional ByVal LevelIndex As Integer = 0) As MemberCollection

		Dim lmember, lmemTotal, lmemBetween As Member
		Dim ahead As String
		Dim lmembers As MemberCollection
		Dim NoMembers, newmember As Boolean
		Dim lposparent As Integer

		lmembers = New MemberCollection
		NoMembers = True
		lposparent = -1
		' A position starts a sibling when it is the first one, shares its parent with the
		' previous one, matches the depth of the last parent seen, or follows an All position or a
		' position of equal depth.
		Do While pos < objAxis.Positions.Count
			newmember = False
			If NoMembers Then
				newmember = True
			ElseIf objAxis.Positions(pos).Members(h).ParentSameAsPrevious Then
				newmember = True
			ElseIf lposparent > -1 Then
				If objAxis.Positions(pos).Members(h).LevelDepth = objAxis.Positions(lposparent).Members(h).LevelDepth Then
					newmember = True
				End If
			ElseIf pos > 0 Then
				If objAxis.Positions(pos - 1).Members(h).UniqueName() = GetDimensionAllMemberMDX(objDim) Then
					newmember = True
				ElseIf objAxis.Positions(pos).Members(h).LevelDepth = objAxis.Positions(pos - 1).Members(h).LevelDepth Then
					newmember = True
				End If

			End If
			If newmember Then

				NoMembers = False
				If pos > 0 Then

					ahead = objAxis.Positions(pos - 1).Members(h).UniqueName
				Else
					ahead = ""
				End If


				' Only the All position at the very start of the outermost hierarchy becomes the
				' total member, named after TotalTitle; other All positions add nothing here.
				If objAxis.Positions(pos).Members(h).UniqueName = GetDimensionAllMemberMDX(objDim) Then
					'totals
					If pos = 0 And h = 0 Then
						lmemTotal = Factory.CreateMember
						lmemTotal.Caption = _ept.TotalTitle
						lmemTotal.Name = _ept.TotalTitle
						lmemTotal.UniqueName = _ept.TotalTitle
						lmemTotal.HasDimensionChild = False
						lmemTotal.ParentMembers = lmembers
					End If
				ElseIf objAxis.Positions(pos).Members(h).UniqueName = ahead Then
					lmemBetween = lmembers(lmembers.Count - 1)
					lmemBetween.Tag = lmemBetween.Tag & "," & pos

				Else

					lmember = Factory.CreateMember
					lmember.Caption = objAxis.Positions(pos).Members(h).Caption
					lmember.Name = objAxis.Positions(pos).Members(h).Name
					lmember.UniqueName = objAxis.Positions(pos).Members(h).UniqueName
					' A member can have a dimension child only if ADOMD reports children and there
					' is either another dimension after it or a deeper level in its own dimension.
					lmember.HasDimensionChild = GetAdomdMemberChildCount(objAxis.Positions(pos).Members(h)) > 0 And (Not objDim.Child Is Nothing Or objDim.Levels.Count - 1 > LevelIndex)
					lmember.Tag = pos
					lmember.TagInt = pos
					lmember.ParentMembers = lmembers
					lmembers.Add(lmember)

				End If

				pos += 1
			Else
				' A deeper position opens the previous member's children: after a1 at depth 1 come
				' a1.x and a1.y at depth 2, collected by the recursion until a shallower a2 ends
				' it, and back here a2 matches the depth saved in lposparent and becomes a sibling
				' of a1.
				If objAxis.Positions(pos).Members(h).LevelDepth > objAxis.Positions(pos - 1).Members(h).LevelDepth Then
					lposparent = pos - 1
					lmembers(lmembers.Count - 1).Children = DimensionToMembers(objAxis, h, objDim, pos, lmembers(lmembers.Count - 1), LevelIndex + 1)
				ElseIf objAxis.Positions(pos).Members(h).UniqueName() = GetDimensionAllMemberMDX(objDim) AndAlso LevelIndex = 0 Then
					'Last members are hidden in contextual
					pos += 1
				Else
					Exit Do
				End If
			End If

		Loop

		' The total member goes before all members for Beforetotal dimensions and after them
		' otherwise.
		If (Not lmemTotal Is Nothing) Then
            If objDim.Beforetotal Then
                lmembers.Insert(0, lmemTotal)
            Else
                lmembers.Add(lmemTotal)
            End If
        End If
        lmembers.Dimension = objDim
        lmembers.Level = objDim.Levels(LevelIndex)
        Return lmembers

    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the model cell set from the data query, one row position at a time, tagging each
    ''' cell with its row member and measure.
    ''' </summary>
    Private Sub CreateCellSet(ByRef eptCst As CellSet, ByRef cst As Microsoft.AnalysisServices.AdomdClient.CellSet, ByVal MemberSetIndex As Integer)

        Dim c, r, Measure As Integer
        Dim rowMem As Member
        Dim AdomdCell As Microsoft.AnalysisServices.AdomdClient.Cell
        Dim measures As MeasureCollection
        Dim eptCell As Cell
        eptCst.Cells.Clear()

        ' With measures on columns, each column position is followed by its measures: 2 columns
        ' and 3 measures give 6 columns, c0m0, c0m1, c0m2, c1m0, and so on. The Pages axis, Axes(2),
        ' comes only when GetCellSetMDX lists measures; without it the second branch reads one
        ' block of the cube's default measure, with no Measure on the cells.
        If cst.Axes.Count >= 3 And _ept.MeasuresPosition = EnumMeasuresPosition.emCol Then

            'MDX result has more than 2 cols

            eptCst.SetColumnCount(cst.Axes(0).Positions.Count * cst.Axes(2).Positions.Count)

            For r = 0 To cst.Axes(1).Positions.Count - 1
                rowMem = FindRowDimensionMember(cst.Axes(1), r, MemberSetIndex)
                For c = 0 To cst.Axes(0).Positions.Count - 1
                    For Measure = 0 To cst.Axes(2).Positions.Count - 1
                        AdomdCell = cst(c, r, Measure) 'Cell position
                        measures = eptCst.Measures
                        eptCell = ASCellToeptCell(AdomdCell, measures(Measure), rowMem)
                        eptCst.Cells.Add(eptCell)
                    Next
                Next

            Next
        Else
            ' Here the cells of one row position come measure by measure: with 2 columns and 3
            ' measures the order is m0c0, m0c1, m1c0, m1c1, m2c0, m2c1, while the column count
            ' stays 2.
            eptCst.SetColumnCount(cst.Axes(0).Positions.Count)
            For r = 0 To cst.Axes(1).Positions.Count - 1
                rowMem = FindRowDimensionMember(cst.Axes(1), r, MemberSetIndex)
                For Measure = 0 To If(cst.Axes.Count >= 3, cst.Axes(2).Positions.Count, 1) - 1
                    For c = 0 To cst.Axes(0).Positions.Count - 1
                        AdomdCell = If(cst.Axes.Count >= 3, cst(c, r, Measure), cst(c, r)) 'Cell position
                        measures = eptCst.Measures
                        eptCell = ASCellToeptCell(AdomdCell, If(measures.Count = 0, Nothing, measures(Measure)), rowMem)
                        eptCst.Cells.Add(eptCell)
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks the hierarchies of a row position from innermost to outermost and returns the first
    ''' whose unique name exists in the slot collection; if none match, it returns the total member,
    ''' which may also be missing.
    ''' </summary>
    Private Function FindRowDimensionMember(ByRef objAxis As Microsoft.AnalysisServices.AdomdClient.Axis, ByVal row As Integer, ByVal MemberSetIndex As Integer) As Member
        Dim h As Integer
        Dim mem As Member
        For h = objAxis.Set.Hierarchies.Count - 1 To 0 Step -1

            mem = _ept.RowDimensionTree.MemberSet(MemberSetIndex).FindByUniqueName(objAxis.Positions(row).Members(h).UniqueName)
            If Not mem Is Nothing Then Exit For

        Next
        If mem Is Nothing Then
            mem = _ept.RowDimensionTree.MemberSet(MemberSetIndex).FindByUniqueName(_ept.TotalTitle)
        End If
        FindRowDimensionMember = mem

    End Function

    ''' <summary>
    ''' Colours are copied only when the data source enables them; the measure may be Nothing when
    ''' the query had no Pages axis.
    ''' </summary>
    Private Function ASCellToeptCell(ByRef ASCell As Microsoft.AnalysisServices.AdomdClient.Cell, ByRef objMeasure As Measure, ByRef memRow As Member) As Cell

        ASCellToeptCell = New Cell
        ASCellToeptCell.Value = ASCell.Value
        ASCellToeptCell.FormattedValue = ASCell.FormattedValue

        If _ds.CellForeColor Then
            ASCellToeptCell.Style.ForeColor = IntegerToColor(CStr(ASCell.CellProperties("FORE_COLOR").Value))
        End If
        If _ds.CellBackColor Then
            ASCellToeptCell.Style.BackColor = IntegerToColor(CStr(ASCell.CellProperties("BACK_COLOR").Value))
        End If
        ASCellToeptCell.Measure = objMeasure
        ASCellToeptCell.RowMember = memRow

    End Function

    ''' <summary>
    ''' Yields "{[Name].[Hierarchy].[FirstLevel].allmembers}", used for root blocks and for the
    ''' dimension loaded after a fully expanded member.
    ''' </summary>
    Public Function GetFirstDimensionLevelMembersMDX(ByRef objdim As Dimension) As String
        Return "{[" & objdim.Name & "].[" & objdim.Hierarchy & "].[" & objdim.Levels(0).Name & "].allmembers}"
    End Function

    ''' <summary>
    ''' Axis members are compared with this unique name as a string to recognise total positions.
    ''' </summary>
    Public Function GetDimensionAllMemberMDX(ByRef objDim As Dimension) As String
        Return objDim.AllMember.UniqueName
    End Function
    ''' <summary>
    ''' Must produce the same name in the With declarations and in the Where tuple, since
    ''' GetFilterMDX refers to the members declared by GetMembersMDX.
    ''' </summary>
    Public Function GetDimensionFilterMDX(ByRef objDim As Dimension) As String
        Return "[" & objDim.Name & "].[" & objDim.Hierarchy & "].[_Filter]"
    End Function
    ''' <summary>
    ''' Scans backwards from Pos-1 and keeps overwriting the result, so it ends with the depth of
    ''' the earliest non-All position before Pos, or -1 when there is none.
    ''' </summary>
    Public Function PrePosDepthNoRootMember(ByRef objAxis As Object, ByVal h As Integer, ByVal Pos As Integer, ByVal AllMemberUniqueName As String) As Integer
        Dim lcounter As Integer
        PrePosDepthNoRootMember = -1
        For lcounter = Pos - 1 To 0 Step -1
            If objAxis.Positions(lcounter).Members(h).UniqueName <> AllMemberUniqueName Then
                PrePosDepthNoRootMember = objAxis.Positions(lcounter).Members(h).LevelDepth
            End If
        Next
    End Function
End Class
