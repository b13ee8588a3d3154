''' <summary>
''' Holds a pivot layout: row and column DimensionTrees, filter dimensions, a DataSet whose CellSets
''' hold Cells and a DataSource, plus caption text and display flags. InitePivotTable fills each
''' tree's MemberSet with one member tree per dimension, built by CreateMemberTree from each level's
''' InitExpandedMember. FindMember looks a member up by ID across both trees, and ClearData drops
''' cell contents without touching the layout.
''' </summary>
<Serializable()> _
Public NotInheritable Class PivotTable

    ''' <summary>
    ''' Factory supplies the starting trees and data set, so a new instance is usable before any
    ''' setter runs; setters can swap in other objects or Nothing.
    ''' </summary>
    Private _RowDimensionTree As DimensionTree = Factory.CreateDimensionTree()
    Private _ColDimensionTree As DimensionTree = Factory.CreateDimensionTree()
    Private _FilterDimensions As New DimensionCollection
    Private _DataSet As DataSet = Factory.CreateDataSet()

    Private _DataSource As DataSource '数据源

    Public Property RowDimensionTree() As DimensionTree
        Get
            Return _RowDimensionTree
        End Get
        Set(ByVal Value As DimensionTree)
            _RowDimensionTree = Value
        End Set
    End Property

    Public Property ColDimensionTree() As DimensionTree
        Get
            Return _ColDimensionTree
        End Get
        Set(ByVal Value As DimensionTree)
            _ColDimensionTree = Value
        End Set
    End Property

    Public Property FilterDimensions() As DimensionCollection
        Get
            Return _FilterDimensions
        End Get
        Set(ByVal Value As DimensionCollection)
            _FilterDimensions = Value
        End Set
    End Property

    Public Property DataSet() As DataSet
        Get
            Return _DataSet
        End Get
        Set(ByVal Value As DataSet)
            _DataSet = Value
        End Set
    End Property

    Public Property DataSource() As DataSource
        Get
            Return _DataSource
        End Get
        Set(ByVal Value As DataSource)
            _DataSource = Value
        End Set
    End Property

    ''' <summary>
    ''' This and the caption and title defaults below hold until a caller assigns new text.
    ''' </summary>
    Private _SubtotalTitle As String = "Subtotal"
    Public Property SubtotalTitle() As String
        Get
            Return _SubtotalTitle
        End Get
        Set(ByVal Value As String)
            _SubtotalTitle = Value
        End Set
    End Property

    Private _OKButtonCaption As String = "  OK  "
    Public Property OKButtonCaption() As String
        Get
            Return _OKButtonCaption
        End Get
        Set(ByVal Value As String)
            _OKButtonCaption = Value
        End Set
    End Property

    Private _CancelButtonCaption As String = "Cancel"
    Public Property CancelButtonCaption() As String
        Get
            Return _CancelButtonCaption
        End Get
        Set(ByVal Value As String)
            _CancelButtonCaption = Value
        End Set
    End Property

    Private _TotalTitle As String = "Total"
    Public Property TotalTitle() As String
        Get
            Return _TotalTitle
        End Get
        Set(ByVal Value As String)
            _TotalTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' Both the empty-row and empty-column flags start False.
    ''' </summary>
    Private _ShowEmptyRows As Boolean = False
    Public Property ShowEmptyRows() As Boolean
        Get
            Return _ShowEmptyRows
        End Get
        Set(ByVal Value As Boolean)
            _ShowEmptyRows = Value
        End Set
    End Property

    Private _ShowEmptyCols As Boolean = False
    Public Property ShowEmptyCols() As Boolean
        Get
            Return _ShowEmptyCols
        End Get
        Set(ByVal Value As Boolean)
            _ShowEmptyCols = Value
        End Set
    End Property

    Private _MeasuresPosition As EnumMeasuresPosition = EnumMeasuresPosition.emCol
    Public Property MeasuresPosition() As EnumMeasuresPosition
        Get
            Return _MeasuresPosition
        End Get
        Set(ByVal Value As EnumMeasuresPosition)
            _MeasuresPosition = Value
        End Set
    End Property

    Private _ActionEnabled As Boolean = True
    Public Property ActionEnabled() As Boolean
        Get
            Return _ActionEnabled
        End Get
        Set(ByVal Value As Boolean)
            _ActionEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' None of the image URL properties has a default, so each reads Nothing until assigned.
    ''' </summary>
    Private _ExpandImageURL As String
    Friend Property ExpandImageURL() As String
        Get
            Return _ExpandImageURL
        End Get
        Set(ByVal Value As String)
            _ExpandImageURL = Value
        End Set
    End Property

    Private _ShrinkImageURL As String
    Friend Property ShrinkImageURL() As String
        Get
            Return _ShrinkImageURL
        End Get
        Set(ByVal Value As String)
            _ShrinkImageURL = Value
        End Set
    End Property

    Private _DrillUpImageURL As String
    Friend Property DrillUpImageURL() As String
        Get
            Return _DrillUpImageURL
        End Get
        Set(ByVal Value As String)
            _DrillUpImageURL = Value
        End Set
    End Property

    Private _FilterImageURL As String
    Friend Property FilterImageURL() As String
        Get
            Return _FilterImageURL
        End Get
        Set(ByVal Value As String)
            _FilterImageURL = Value
        End Set
    End Property

    Private _CloseImageURL As String
    Friend Property CloseImageURL() As String
        Get
            Return _CloseImageURL
        End Get
        Set(ByVal Value As String)
            _CloseImageURL = Value
        End Set
    End Property

    '初始化
    Friend Sub InitePivotTable()
        ' Builds only while the set is still empty, so calling this again keeps member trees and
        ' the expansion state already in them.
        If RowDimensionTree.MemberSet.Count = 0 Then
            RowDimensionTree.MemberSet.Clear()
            Dim rowMember As MemberCollection
            Dim rowDim As Dimension
            ' One collection per dimension in Dimensions order, so MemberSet index i lines up with
            ' Dimensions index i.
            For Each rowDim In RowDimensionTree.Dimensions
                rowMember = CreateMemberTree(rowDim)
                RowDimensionTree.MemberSet.Add(rowMember)
            Next
        End If

        If ColDimensionTree.MemberSet.Count = 0 Then
            ColDimensionTree.MemberSet.Clear()
            Dim colMember As MemberCollection
            Dim colDim As Dimension
            For Each colDim In ColDimensionTree.Dimensions
                colMember = CreateMemberTree(colDim)
                ColDimensionTree.MemberSet.Add(colMember)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the initial expanded path for objDim and its Child chain: at each level the level's
    ''' InitExpandedMember is added to the current collection, and the walk moves into that member's
    ''' Children. For dimension A with levels L1 and L2 and a child B with one level, the result is
    ''' m1 holding m2 in its Children, while m2's Children gets Dimension B and Level L1 but no
    ''' member.
    ''' </summary>
    Friend Function CreateMemberTree(ByRef objDim As Dimension) As MemberCollection
        Dim objColl As New MemberCollection
        Dim rootColl As MemberCollection = objColl
        Dim rootDim As Dimension = objDim
        Dim rootMember As Member
        ' Set up front so the returned collection has a dimension even when objDim has no levels.
        rootColl.Dimension = objDim
        Do While Not rootDim Is Nothing
            Dim objLevel As Level
            For Each objLevel In rootDim.Levels
                rootColl.Dimension = rootDim
                rootColl.Level = objLevel
                ' Exit Do ends the whole walk, so child dimensions below a level without an
                ' initial member are never visited.
                If objLevel.InitExpandedMember Is Nothing Then
                    Exit Do
                End If
                ' The last level of the last dimension gets no member: the collection is labelled
                ' with it and left empty.
                If rootDim.Child Is Nothing And rootDim.Levels.IndexOf(objLevel) = (rootDim.Levels.Count - 1) Then
                    Exit Do
                End If
                rootColl.Add(objLevel.InitExpandedMember)
                ' Each new member points back at its containing collection and starts as the
                ' expand point.
                rootColl(rootColl.Count - 1).ParentMembers = rootColl
                rootColl(rootColl.Count - 1).Action = EnumAction.emExpand
                rootColl(rootColl.Count - 1).HasDimensionChild = True
                If Not rootMember Is Nothing Then
                    rootColl(rootColl.Count - 1).Parent = rootMember
                    ' The parent loses emExpand once a deeper member exists, so only the deepest
                    ' member on the path keeps it.
                    rootMember.Action = EnumAction.emNoSet
                End If
                rootMember = rootColl(rootColl.Count - 1)
                rootColl = rootColl(rootColl.Count - 1).Children
            Next
            ' rootMember carries over, so the first member of the child dimension is parented to
            ' the last member of this one.
            rootDim = rootDim.Child
        Loop
        Return objColl
    End Function

    ''' <summary>
    ''' Columns are searched first, so an ID found in both trees returns the column member; Nothing
    ''' when neither holds it.
    ''' </summary>
    Friend Function FindMember(ByVal MemberID As Integer) As Member
        Dim objMember As Member = ColDimensionTree.MemberSet.FindMember(MemberID)
        If objMember Is Nothing Then
            objMember = RowDimensionTree.MemberSet.FindMember(MemberID)
        End If
        Return objMember
    End Function

    ''' <summary>
    ''' Empties the cells of every CellSet but keeps the CellSets themselves.
    ''' </summary>
    Public Sub ClearData()
        Dim objCellSet As CellSet
        For Each objCellSet In DataSet.CellSets
            objCellSet.Cells.Clear()
        Next
    End Sub

End Class
