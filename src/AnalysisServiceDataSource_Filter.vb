' Builds filter member trees for a pivot table from an Analysis Services cube, working through
' ADOMD objects. Each public method opens a connection from the data source and closes it in a
' Finally block. GetFilterTree finds the cube member for each selected filter member and collects
' all their ancestors into an expand list. It then builds the tree from the first level of the
' hierarchy, descending only into members on that list, so each selected member's path is loaded.
' GetChildren loads one level below a member. Members that cannot be found are skipped rather than
' raising an error.
Imports Microsoft.VisualBasic
Imports System

Friend NotInheritable Class AnalysisServiceDataSource_Filter

#Region " Members "
	Private _ept As SysaLio.Pivot.PivotTable

	''' <summary>
	''' Supplies the connection through Open and Close; each public method pairs these calls in
	''' Try/Finally.
	''' </summary>
	Private _ds As SysaLio.Pivot.DataSource

	''' <summary>
	''' Name of the cube looked up on the connection in every query.
	''' </summary>
	Private _CubeName As String
#End Region

#Region " Construct "
	Public Sub New(ByRef ept As SysaLio.Pivot.PivotTable, ByRef ds As SysaLio.Pivot.DataSource, ByVal CubeName As String)
		Me._ept = ept
		Me._ds = ds
		Me._CubeName = CubeName
	End Sub
#End Region

#Region " Methods "
	Public Function GetChildren(ByRef mem As SysaLio.Pivot.Member, ByVal BaseID As Integer) As MemberCollection
		' The connection is typed Object, so the Cubes, Dimensions and Levels calls on it are
		' resolved late, at run time.
		Dim Connection As Object = Me._ds.Open()
		Try
			' A member that cannot be found in the cube gives no children.
			Dim asMem As Microsoft.AnalysisServices.AdomdClient.Member = eptMemberToAsMember(mem, Connection)
			Dim asMems As Microsoft.AnalysisServices.AdomdClient.MemberCollection = If(asMem Is Nothing, Nothing, asMem.GetChildren)

			Dim i As Integer
			Dim objMem As SysaLio.Pivot.Member
			Dim mems As New SysaLio.Pivot.MemberCollection

			' The children join the same dimension as the member's own collection, so later
			' lookups of these children resolve against that dimension.
			mems.Dimension = mem.ParentMembers.Dimension

			' When asMems is Nothing the upper bound is -1 and the loop does not run, so an empty
			' collection is returned. IDs count up from BaseID: three children with BaseID 100 get
			' IDs 100, 101 and 102.
			For i = 0 To If(asMems Is Nothing, 0, asMems.Count) - 1
				objMem = AsMemberToeptMember(asMems(i), BaseID + i)

				' The ParentMembers link gives each child the dimension that eptMemberToAsMember
				' needs to find it again.
				objMem.ParentMembers = mems
				mems.Add(objMem)
			Next
			Return mems
		Finally
			Me._ds.Close(Connection)
		End Try
	End Function

	Public Function GetFilterTree(ByRef objDimension As SysaLio.Pivot.Dimension, ByRef FilterMembers As MemberCollection) As MemberCollection
		Dim Connection As Object = Me._ds.Open()
		Try
			Dim asMem As Microsoft.AnalysisServices.AdomdClient.Member
			Dim asMems As Microsoft.AnalysisServices.AdomdClient.MemberCollection
			Dim objFilterMems As New ArrayList

			Dim fm As SysaLio.Pivot.Member
			' Filter members that are not found in the cube are dropped here and take no part in
			' the expansion.
			For Each fm In FilterMembers
				asMem = eptMemberToAsMember(fm, Connection)
				If Not asMem Is Nothing Then
					objFilterMems.Add(asMem)
				End If
			Next

			Dim i As Integer = 0
			Dim arrExpandMembers As New ArrayList
			' The walk starts at the parent, so a selected member is expanded only if it is also
			' another one's ancestor. It stops at the first ancestor already listed, whose own
			' ancestors are already there: for A/B/C then A/B/D, the first pass adds B and A, and
			' the second stops at B.
			For i = 0 To objFilterMems.Count - 1
				asMem = objFilterMems(i).parent
				Do While Not asMem Is Nothing
					If ExistMember(arrExpandMembers, asMem) Then Exit Do
					arrExpandMembers.Add(asMem)
					asMem = asMem.Parent
				Loop
			Next

			' The members of the hierarchy's first level become the roots of the tree.
			asMems = Connection.Cubes(_CubeName).Dimensions(objDimension.Name).Hierarchies(objDimension.Hierarchy).Levels(0).GetMembers

			Return CreateFilterTree(asMems, arrExpandMembers, objDimension)
		Finally
			Me._ds.Close(Connection)
		End Try
	End Function

	''' <summary>
	''' 将AsMember转换为Member
	''' </summary>
	''' <param name="asMems"></param>
	''' <param name="ExpandMembers"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function CreateFilterTree(ByRef asMems As Microsoft.AnalysisServices.AdomdClient.MemberCollection, ByRef ExpandMembers As ArrayList, ByRef objDimension As SysaLio.Pivot.Dimension) As MemberCollection
		Dim CurAsMem As Object
		Dim objMem As SysaLio.Pivot.Member

		Dim mems As New MemberCollection
		mems.Dimension = objDimension
		' Every member gets a fresh ID from gManageID.NewID. Only members on the expand list get
		' their children loaded, recursively; the others stay collapsed.
		For Each CurAsMem In asMems
			objMem = AsMemberToeptMember(CurAsMem, gManageID.NewID)
			objMem.ParentMembers = mems
			mems.Add(objMem)

			If ExistMember(ExpandMembers, CurAsMem) Then
				objMem.Children = CreateFilterTree(CurAsMem.GetChildren, ExpandMembers, objDimension)
			End If
		Next
		Return mems
	End Function

	''' <summary>
	''' AsMember==>ePTMember
	''' </summary>
	''' <param name="asMem"></param>
	''' <param name="MemberID"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function AsMemberToeptMember(ByRef asMem As Object, ByVal MemberID As Integer) As SysaLio.Pivot.Member
		Dim mem As New SysaLio.Pivot.Member(MemberID)
		' Set from the cube's child count, so a collapsed node can still show that it has children
		' without loading them.
		mem.HasDimensionChild = (GetAdomdMemberChildCount(asMem) > 0)
		mem.Caption = asMem.Caption
		mem.Name = asMem.Name
		mem.UniqueName = asMem.UniqueName
		mem.LevelName = asMem.ParentLevel.Name
		Return mem
	End Function

	''' <summary>
	''' ePTMember=>AsMember
	''' </summary>
	''' <param name="mem"></param>
	''' <param name="Connection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function eptMemberToAsMember(ByVal mem As SysaLio.Pivot.Member, ByRef Connection As Object) As Object
		Dim mems As Microsoft.AnalysisServices.AdomdClient.MemberCollection
		Dim rm As Object
		Try
			' The search uses the level named by the member's LevelName, inside the dimension and
			' hierarchy of its ParentMembers collection, so both must be set. Find matches on
			' Name. Any exception on the way gives Nothing.
			mems = Connection.Cubes(_CubeName).Dimensions(mem.ParentMembers.Dimension.Name).Hierarchies(mem.ParentMembers.Dimension.Hierarchy).Levels(mem.LevelName).GetMembers
			rm = mems.Find(mem.Name)
		Catch ex As Exception
			rm = Nothing
		End Try
		Return rm
	End Function

	''' <summary>
	''' 存在成员
	''' </summary>
	''' <param name="asMem"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function ExistMember(ByRef arr As ArrayList, ByRef asMem As Object) As Boolean
		Dim i As Integer
		For i = 0 To arr.Count - 1
			' Matches by UniqueName in a linear scan, so each call costs one pass over the list.
			If arr(i).UniqueName = asMem.Uniquename Then
				Return True
			End If
		Next
		Return False
	End Function

#End Region

End Class
