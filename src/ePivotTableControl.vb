' Hosts a pivot table in an ASP.NET page as a composite control that rebuilds its child table on
' every request. It shows either the pivot grid or, while a filter dimension is chosen, a tree for
' picking that dimension's filter members. Init builds per-control session keys and the two scroll
' hidden fields. LoadControlState then restores the pivot, the filter dimension and its member
' tree, preferring a member tree and ID counter left in session by on-demand tree population.
' Click handlers change a member's action, an axis drill stack or the filter state, then call
' CreateChildControls to rebuild at once; Render writes the hidden fields and the table, and
' SaveControlState stores the pivot after clearing its data.
Imports System.Drawing
Imports System.Collections
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports SysaLio.Pivot.mdlCommon
Imports SysaLio.Pivot.mdlTable
Imports SysaLio.Pivot.mdlTreeView


''' <summary>
''' Because Init registers the control for control state, the pivot, the filter dimension and the
''' member tree travel in control state on each postback.
''' </summary>
<Serializable(), _
ToolboxData("<{0}:ePivotTableControl runat=server></{0}:ePivotTableControl>"), _
ToolboxBitmap(GetType(ePivotTableControl), "ePivotTable.bmp")> _
Public NotInheritable Class ePivotTableControl
    Inherits CompositeControl
    Implements INamingContainer


    ''' <summary>
    ''' The table built by the last CreateChildControls call. While it is still Nothing, as in
    ''' design mode, Render falls back to the base rendering.
    ''' </summary>
    Private mTable As Table
    ''' <summary>
    ''' Set only by TreeView_Load, so FilterConfirm can read the selected or checked nodes only
    ''' after the filter tree's TreeView has raised Load in this request.
    ''' </summary>
    Private mTreeView As TreeView
    ''' <summary>
    ''' The scroll offsets are kept in these two hidden fields. Their fixed IDs give them stable
    ''' client IDs, which ScrollLeftClientRefString and ScrollTopClientRefString expose.
    ''' </summary>
    Private mhdnScrollLeft As HiddenField
    Private mhdnScrollTop As HiddenField
    ''' <summary>
    ''' Session keys built in Init from the control ID and the request path, so different controls
    ''' or pages get separate entries. They carry the member tree and the next member ID from
    ''' TreeView_TreeNodePopulate to the following LoadControlState.
    ''' </summary>
    Private mCurrFilterMembersSessionID As String
    Private mManageIDSessionID As String
    ''' <summary>
    ''' True only in the request whose filter link was clicked; Init resets it, and FilterTree
    ''' receives it.
    ''' </summary>
    Private mblnClickFilter As Boolean = False

    ''' <summary>
    ''' Used by the base Render only when no table was built, which happens in design mode because
    ''' CreateChildControls builds nothing there.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal output As HtmlTextWriter)
        output.Write("<Table  height='100%' width='100%' border='1'><tr><td>ePivotTable</td></tr></Table>")
    End Sub


    Private Sub ePivotTable_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        ' Control state has to be requested here for SaveControlState and LoadControlState to be
        ' called at all.
        Me.Page.RegisterRequiresControlState(Me)

        mblnClickFilter = False
        mCurrFilterMembersSessionID = "_LIOKJYTH675B436Ki99_6hgg6_" & Me.ID & Me.Context.Request.Url.AbsolutePath
        mManageIDSessionID = "_JYHGRFV876545JUJ_i7uhy_" & Me.ID & Me.Context.Request.Url.AbsolutePath

        mhdnScrollTop = New HiddenField
        mhdnScrollTop.ID = "ScrollTop"
        mhdnScrollLeft = New HiddenField
        mhdnScrollLeft.ID = "ScrollLeft"

    End Sub


    Private Sub ePivotTable_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        ' Builds the children here unless a click handler or DataBind has already set
        ' ChildControlsCreated, in which case EnsureChildControls skips the call.
        Me.EnsureChildControls()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole child tree from the current state, and can run more than once in a
    ''' request: through EnsureChildControls, and again after each click handler changes the pivot
    ''' or the filter state. The image URLs point at resources embedded in this control's assembly.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        ' In design mode nothing is built and mTable stays Nothing, so Render shows the
        ' placeholder from RenderContents.
        If Not Me.DesignMode Then
            Me.PivotTable.FilterImageURL = Me.Page.ClientScript.GetWebResourceUrl(Me.GetType(), "filter.gif")
            Me.PivotTable.DrillUpImageURL = Me.Page.ClientScript.GetWebResourceUrl(Me.GetType(), "drillup.gif")
            Me.PivotTable.ExpandImageURL = Me.Page.ClientScript.GetWebResourceUrl(Me.GetType(), "expand.gif")
            Me.PivotTable.ShrinkImageURL = Me.Page.ClientScript.GetWebResourceUrl(Me.GetType(), "shrink.gif")
            Me.PivotTable.CloseImageURL = Me.Page.ClientScript.GetWebResourceUrl(Me.GetType(), "close.gif")
            Me.PivotTable.InitePivotTable()

            ' Clearing first lets a repeated call replace the previous build rather than add a
            ' second table beside it.
            Me.Controls.Clear()
            Me.ClearChildState()
            Me.ClearChildViewState()

            Me.Controls.Add(mhdnScrollTop)
            Me.Controls.Add(mhdnScrollLeft)

            ' With no filter dimension the control is in grid mode: the data source refreshes the
            ' pivot and Display turns it into a table. Otherwise FilterTree builds the member
            ' picker for the chosen dimension, using the current member tree.
            If Me.CurrFilterDimension Is Nothing Then
                Page.ClientScript.RegisterClientScriptResource(Me.GetType(), "PivotTable.js")
                Me.PivotTable.DataSource.Refresh(Me.PivotTable)
                Dim mDisplay As New Display(Me)
                mDisplay.ShrinkImageURL = Me.PivotTable.ShrinkImageURL
                mDisplay.ExpandImageURL = Me.PivotTable.ExpandImageURL
                mTable = mDisplay.ToTable()
                Me.Controls.Add(mTable)
            Else
                Page.ClientScript.RegisterClientScriptResource(Me.GetType(), "FilterTree.js")
                Dim mFilterTree As New FilterTree(Me, Me.CurrFilterDimension, Me.CurrFilterMemberTree, mblnClickFilter)
                mTable = mFilterTree.ToTable()
                Me.Controls.Add(mTable)
            End If

            ' The children are rebuilt on every request with the member IDs of this build; their
            ' view state would load the previous build's MemberID attributes back into them.
            mTable.EnableViewState = False

            ' ChildControlsCreated is set afterwards so that a later EnsureChildControls call, as
            ' in PreRender, does not rebuild the children again.
            MyBase.CreateChildControls()

            Me.ChildControlsCreated = True
        End If

    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Writes only the hidden fields and the table, with no outer tag of its own. The base
        ' rendering is used only when no table exists.
        If Not mTable Is Nothing Then
            mhdnScrollLeft.RenderControl(writer)
            mhdnScrollTop.RenderControl(writer)
            mTable.RenderControl(writer)
        Else
            MyBase.Render(writer)
        End If

    End Sub

    Public Overrides Sub DataBind()
        ' Rebuilds the children from the current state so that binding runs against a fresh table.
        Me.CreateChildControls()
        MyBase.DataBind()
    End Sub

    ''' <summary>
    ''' Reads the list written by SaveControlState by index, in the same order: base state, pivot,
    ''' filter dimension, member tree.
    ''' </summary>
    Protected Overrides Sub LoadControlState(ByVal savedState As Object)
        If Not savedState Is Nothing Then
            Dim ar As ArrayList = savedState
            MyBase.LoadControlState(ar.Item(0))
            Me.PivotTable = ar.Item(1)
            ' A counter left in session by TreeView_TreeNodePopulate in an earlier request is used
            ' once and then removed.
            If Me.Page.Session(mManageIDSessionID) IsNot Nothing Then
                ' gManageID is a module field, so this value is shared by every request in the
                ' application; CurrID only moves it forward.
                gManageID.CurrID = Me.Page.Session(mManageIDSessionID)
                Me.Page.Session(mManageIDSessionID) = Nothing
            End If

            Me.CurrFilterDimension = ar.Item(2)

            ' A member tree left in session by TreeView_TreeNodePopulate holds the children it
            ' loaded on demand. When present it takes the place of the tree from control state,
            ' and it is removed after one use.
            If Me.Page.Session(mCurrFilterMembersSessionID) IsNot Nothing Then
                Me.CurrFilterMemberTree = Me.Page.Session(mCurrFilterMembersSessionID)
                Me.Page.Session(mCurrFilterMembersSessionID) = Nothing
            Else
                Me.CurrFilterMemberTree = ar.Item(3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index order here must match LoadControlState, so the two methods have to change together.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Dim ar As New ArrayList
        ar.Add(MyBase.SaveControlState())
        ' ClearData runs before the pivot is stored, so only what it leaves reaches the next
        ' request. Grid mode calls DataSource.Refresh on every build.
        Me.PivotTable.ClearData()
        ar.Add(Me.PivotTable)
        ar.Add(Me.CurrFilterDimension)
        ar.Add(Me.CurrFilterMemberTree)
        Return ar
    End Function


    Private _PivotTable As New PivotTable
    ''' <summary>
    ''' LoadControlState replaces this on each postback that carries saved state, so the initial New
    ''' PivotTable is used only when there is none.
    ''' </summary>
    Property PivotTable() As PivotTable
        Get
            Return _PivotTable
        End Get
        Set(ByVal Value As PivotTable)
            _PivotTable = Value
        End Set
    End Property

    ''' <summary>
    ''' True while a filter dimension is being edited, which is when CreateChildControls builds the
    ''' filter tree instead of the grid.
    ''' </summary>
    ReadOnly Property FilterState()
        Get
            Return Not (Me.CurrFilterDimension Is Nothing)
        End Get
    End Property


    Private _CurrFilterDimension As Dimension
    Private Property CurrFilterDimension() As Dimension
        Get
            Return _CurrFilterDimension
        End Get
        Set(ByVal Value As Dimension)
            _CurrFilterDimension = Value
        End Set
    End Property

    Private _CurrFilterMemberTree As MemberCollection
    ''' <summary>
    ''' Member tree of the dimension being filtered. FilterLinkButton_Click builds it, control state
    ''' carries it, and a session copy replaces it on load when one exists.
    ''' </summary>
    Friend Property CurrFilterMemberTree() As MemberCollection
        Get
            Return _CurrFilterMemberTree
        End Get
        Set(ByVal Value As MemberCollection)
            _CurrFilterMemberTree = Value
        End Set
    End Property


    ''' <summary>
    ''' Client-side reference made of the parent's server ID, a dot and the hidden field's client
    ''' ID.
    ''' </summary>
    Friend ReadOnly Property ScrollTopClientRefString() As String
        Get
            Return Me.Parent.ID & "." & mhdnScrollTop.ClientID
        End Get
    End Property

    Friend ReadOnly Property ScrollLeftClientRefString() As String
        Get
            Return Me.Parent.ID & "." & mhdnScrollLeft.ClientID
        End Get
    End Property

    ''' <summary>
    ''' The drill handlers set these to True when the column or row axis changes. Each request gets
    ''' a new control instance, so they start False every time.
    ''' </summary>
    Private _ResetScrollTop As Boolean = False
    Friend ReadOnly Property ResetScrollTop() As Boolean
        Get
            Return _ResetScrollTop
        End Get
    End Property

    Private _ResetScrollLeft As Boolean = False
    Friend ReadOnly Property ResetScrollLeft() As Boolean
        Get
            Return _ResetScrollLeft
        End Get
    End Property


    ''' <summary>
    ''' The clicked button carries the member ID in its MemberID attribute. The member's Action is
    ''' set and the table is rebuilt at once, so the change shows in this same response.
    ''' </summary>
    Friend Sub ExpandImageButton_Click(ByVal source As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim mMember As Member = Me.PivotTable.FindMember(CType(source, ImageButton).Attributes("MemberID"))
        mMember.Action = EnumAction.emExpand
        Me.CreateChildControls()
    End Sub

    Friend Sub ShrinkImageButton_Click(ByVal source As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim mMember As Member = Me.PivotTable.FindMember(CType(source, ImageButton).Attributes("MemberID"))
        mMember.Action = EnumAction.emShrink
        Me.CreateChildControls()
    End Sub

    ''' <summary>
    ''' The column axis is searched for the member first; the row axis pops its drill stack only
    ''' when the member isn't found there. Whichever axis changes gets its scroll reset flag.
    ''' </summary>
    Friend Sub DrillUpImageButton_Click(ByVal source As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim mMember As Member
        mMember = Me.PivotTable.ColDimensionTree.MemberSet.FindMember(CType(source, ImageButton).Attributes("MemberID"))
        If Not mMember Is Nothing Then
            ' Pop is called on the axis root; the clicked member is used only to set its Action
            ' afterwards.
            Me.PivotTable.ColDimensionTree.MemberSet.RootMember.Pop()
            _ResetScrollLeft = True
        Else
            mMember = Me.PivotTable.RowDimensionTree.MemberSet.FindMember(CType(source, ImageButton).Attributes("MemberID"))
            Me.PivotTable.RowDimensionTree.MemberSet.RootMember.Pop()
            _ResetScrollTop = True
        End If
        mMember.Action = EnumAction.emDrillUp
        Me.CreateChildControls()
    End Sub

    ''' <summary>
    ''' Mirrors the drill-up handler but pushes the clicked member onto its axis root, again
    ''' checking the column axis first.
    ''' </summary>
    Friend Sub DrillDownLinkButton_Click(ByVal source As Object, ByVal e As EventArgs)
        Dim mMember As Member
        mMember = Me.PivotTable.ColDimensionTree.MemberSet.FindMember(CType(source, LinkButton).Attributes("MemberID"))
        If Not mMember Is Nothing Then
            Me.PivotTable.ColDimensionTree.MemberSet.RootMember.Push(mMember)
            _ResetScrollLeft = True
        Else
            mMember = Me.PivotTable.RowDimensionTree.MemberSet.FindMember(CType(source, LinkButton).Attributes("MemberID"))
            Me.PivotTable.RowDimensionTree.MemberSet.RootMember.Push(mMember)
            _ResetScrollTop = True
        End If
        mMember.Action = EnumAction.emDrillDown
        Me.CreateChildControls()

    End Sub

    ''' <summary>
    ''' Enters filter mode. The dimension comes from the button's DimensionID attribute, and its
    ''' member tree is built around its current filter members. Clearing the two session entries
    ''' keeps an older tree or counter from being loaded on the next postback.
    ''' </summary>
    Friend Sub FilterLinkButton_Click(ByVal source As Object, ByVal e As EventArgs)
        Me.CurrFilterDimension = Me.GetFilterDimensionByID(CType(source, LinkButton).Attributes("DimensionID"))
        Me.CurrFilterMemberTree = Me.PivotTable.DataSource.GetFilterTree(Me.CurrFilterDimension, Me.CurrFilterDimension.FilterMembers, Me.PivotTable)
        Me.Page.Session(mCurrFilterMembersSessionID) = Nothing
        Me.Page.Session(mManageIDSessionID) = Nothing
        mblnClickFilter = True
        Me.CreateChildControls()
    End Sub

    Friend Sub TreeView_Load(ByVal sender As Object, ByVal e As EventArgs)
        mTreeView = CType(sender, TreeView)
    End Sub

    ''' <summary>
    ''' Loads a node's children on demand. The working tree is the session copy when one exists, so
    ''' children loaded by earlier expansions are kept.
    ''' </summary>
    Friend Sub TreeView_TreeNodePopulate(ByVal source As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs)
        Dim mMemberFilterTree As MemberCollection
        If Me.Page.Session(mCurrFilterMembersSessionID) Is Nothing Then
            mMemberFilterTree = Me.CurrFilterMemberTree
        Else
            mMemberFilterTree = Me.Page.Session(mCurrFilterMembersSessionID)
        End If

        ' The first population takes its starting ID from gManageID.NewID; later ones start one
        ' above the stored counter. For example, a start of 50 with 3 children stores 53, so the
        ' next call starts at 54.
        Dim mManageID As Integer
        If Me.Page.Session(mManageIDSessionID) Is Nothing Then
            mManageID = gManageID.NewID
        Else
            mManageID = Me.Page.Session(mManageIDSessionID) + 1
        End If

        Dim mMember As Member
        mMember = mMemberFilterTree.FindByID(e.Node.Value)

        ' Children are fetched from the data source only for a member that has none yet; otherwise
        ' the loaded ones are reused.
        If mMember.Children.Count = 0 Then
            mMember.Children = Me.PivotTable.DataSource.GetChildren(mMember, mManageID, Me.PivotTable)
        End If

        Dim mFilterTree As New FilterTree(Me, Me.CurrFilterDimension, Me.CurrFilterMemberTree, mblnClickFilter)
        ' FilterTree is used here only to turn the loaded members into child nodes of the expanded
        ' node.
        mFilterTree.CreateTreeNodes(e.Node.ChildNodes, mMember.Children)
        ' LoadControlState picks both values up from session on the next postback and removes
        ' them.
        Me.Page.Session(mCurrFilterMembersSessionID) = mMemberFilterTree
        Me.Page.Session(mManageIDSessionID) = mManageID + mMember.Children.Count
    End Sub

    ''' <summary>
    ''' Selecting a node filters on that single member, leaves filter mode and rebuilds the grid.
    ''' </summary>
    Friend Sub TreeView_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs)
        FilterConfirm(False)
        CreateChildControls()
    End Sub

    ''' <summary>
    ''' OK filters on every checked node instead of the single selected one.
    ''' </summary>
    Friend Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        FilterConfirm(True)
        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Cancel and the close image: leaves filter mode with the filter unchanged.
    ''' </summary>
    Friend Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.CurrFilterDimension = Nothing
        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Replaces the dimension's filter members with the selected or checked members, looked up by
    ''' ID in CurrFilterMemberTree, then leaves filter mode. The dimension is fetched again by ID
    ''' from the pivot, so the new filter lands on the pivot's own Dimension object. With no
    ''' selection the filter list ends up empty.
    ''' </summary>
    Private Sub FilterConfirm(ByVal ClickButtonOK As Boolean)
        Dim mDimension As Dimension = Me.GetFilterDimensionByID(Me.CurrFilterDimension.ID)
        Dim mList As ArrayList
        If ClickButtonOK = False Then
            mList = New ArrayList
            ' An empty SelectedValue means no node is selected, and mList stays empty.
            If Not mTreeView.SelectedValue = "" Then
                mList.Add(mTreeView.SelectedValue)
            End If
        Else
            ' GetCheckedNodes returns a checked node without its descendants, so a checked parent
            ' stands for its whole subtree.
            mList = mdlTreeView.GetCheckedNodes(mTreeView.Nodes)
        End If
        mDimension.FilterMembers.Clear()

        For i As Integer = 0 To mList.Count - 1
            Dim mMember As Member
            mMember = Me.CurrFilterMemberTree.FindByID(mList.Item(i))
            mDimension.FilterMembers.Add(mMember)
        Next
        Me.CurrFilterDimension = Nothing

    End Sub

    ''' <summary>
    ''' Searches the filter dimensions, then the row dimensions, then the column dimensions, and
    ''' returns the first match or Nothing.
    ''' </summary>
    Private Function GetFilterDimensionByID(ByVal DimensionID As Integer) As Dimension
        Dim mDimension As Dimension
        mDimension = Me.PivotTable.FilterDimensions.GetByDimensionID(DimensionID)
        If mDimension Is Nothing Then
            mDimension = Me.PivotTable.RowDimensionTree.Dimensions.GetByDimensionID(DimensionID)
            If mDimension Is Nothing Then
                mDimension = Me.PivotTable.ColDimensionTree.Dimensions.GetByDimensionID(DimensionID)
            End If
        End If
        Return mDimension
    End Function

    Private _FilterRegionCssClass As String
    ''' <summary>
    ''' These style properties only store class names. Display and FilterTree receive this control
    ''' and can read them.
    ''' </summary>
    Public Property FilterRegionCssClass() As String
        Get
            Return _FilterRegionCssClass
        End Get
        Set(ByVal Value As String)
            _FilterRegionCssClass = Value
        End Set
    End Property

    Private _FilterLinkCssClass As String
    Public Property FilterLinkCssClass() As String
        Get
            Return _FilterLinkCssClass
        End Get
        Set(ByVal Value As String)
            _FilterLinkCssClass = Value
        End Set
    End Property

    Private _DataRegionPanCssClass As String
    Public Property DataRegionPanCssClass() As String
        Get
            Return _DataRegionPanCssClass
        End Get
        Set(ByVal Value As String)
            _DataRegionPanCssClass = Value
        End Set
    End Property

    Private _DataRegionPanParentCssClass As String
    Public Property DataRegionPanParentCssClass() As String
        Get
            Return _DataRegionPanParentCssClass
        End Get
        Set(ByVal Value As String)
            _DataRegionPanParentCssClass = Value
        End Set
    End Property

    Private _DataRegionCssClass As String
    Public Property DataRegionCssClass() As String
        Get
            Return _DataRegionCssClass
        End Get
        Set(ByVal Value As String)
            _DataRegionCssClass = Value
        End Set
    End Property

    Private _DataRegionTopLeftCssClass As String
    Public Property DataRegionTopLeftCssClass() As String
        Get
            Return _DataRegionTopLeftCssClass
        End Get
        Set(ByVal Value As String)
            _DataRegionTopLeftCssClass = Value
        End Set
    End Property

    Private _RowDimensionCssClass As String
    Public Property RowDimensionCssClasss() As String
        Get
            Return _RowDimensionCssClass
        End Get
        Set(ByVal Value As String)
            _RowDimensionCssClass = Value
        End Set
    End Property

    Private _ColDimensionCssClass As String
    Public Property ColDimensionCssClasss() As String
        Get
            Return _ColDimensionCssClass
        End Get
        Set(ByVal Value As String)
            _ColDimensionCssClass = Value
        End Set
    End Property

    Private _MeasureCssClass As String
    Public Property MeasureCssClass() As String
        Get
            Return _MeasureCssClass
        End Get
        Set(ByVal Value As String)
            _MeasureCssClass = Value
        End Set
    End Property


    Private _DataRowCssClass As String
    Public Property DataRowCssClass() As String
        Get
            Return _DataRowCssClass
        End Get
        Set(ByVal Value As String)
            _DataRowCssClass = Value
        End Set
    End Property

    Private _DataRowSubTotalCssClass As String
    Public Property DataRowSubTotalCssClass() As String
        Get
            Return _DataRowSubTotalCssClass
        End Get
        Set(ByVal Value As String)
            _DataRowSubTotalCssClass = Value
        End Set
    End Property

    Private _DataRowTotalCssClass As String
    Public Property DataRowTotalCssClass() As String
        Get
            Return _DataRowTotalCssClass
        End Get
        Set(ByVal Value As String)
            _DataRowTotalCssClass = Value
        End Set
    End Property

    Private _RowDimensionSubTotalCssClass As String
    Public Property RowDimensionSubTotalCssClass() As String
        Get
            Return _RowDimensionSubTotalCssClass
        End Get
        Set(ByVal Value As String)
            _RowDimensionSubTotalCssClass = Value
        End Set
    End Property

    Private _ColDimensionSubTotalCssClass As String
    Public Property ColDimensionSubTotalCssClass() As String
        Get
            Return _ColDimensionSubTotalCssClass
        End Get
        Set(ByVal Value As String)
            _ColDimensionSubTotalCssClass = Value
        End Set
    End Property

    Private _RowDimensionTotalCssClass As String
    Public Property RowDimensionTotalCssClass() As String
        Get
            Return _RowDimensionTotalCssClass
        End Get
        Set(ByVal Value As String)
            _RowDimensionTotalCssClass = Value
        End Set
    End Property

    Private _ColDimensionTotalCssClass As String
    Public Property ColDimensionTotalCssClass() As String
        Get
            Return _ColDimensionTotalCssClass
        End Get
        Set(ByVal Value As String)
            _ColDimensionTotalCssClass = Value
        End Set
    End Property

    Private _RowDimensionTitleCssClass As String
    Public Property RowDimensionTitleCssClass() As String
        Get
            Return _RowDimensionTitleCssClass
        End Get
        Set(ByVal Value As String)
            _RowDimensionTitleCssClass = Value
        End Set
    End Property

    Private _FirstRowDimensionTitleCssClass As String
    Public Property FirstRowDimensionTitleCssClass() As String
        Get
            Return _FirstRowDimensionTitleCssClass
        End Get
        Set(ByVal Value As String)
            _FirstRowDimensionTitleCssClass = Value
        End Set
    End Property

    Private _ColDimensionTitlePanCssClass As String
    Public Property ColDimensionTitlePanCssClass() As String
        Get
            Return _ColDimensionTitlePanCssClass
        End Get
        Set(ByVal Value As String)
            _ColDimensionTitlePanCssClass = Value
        End Set
    End Property

    Private _ColDimensionTitleCssClass As String
    Public Property ColDimensionTitleCssClass() As String
        Get
            Return _ColDimensionTitleCssClass
        End Get
        Set(ByVal Value As String)
            _ColDimensionTitleCssClass = Value
        End Set
    End Property

    Private _DimensionTitleLinkCssClass As String
    Public Property DimensionTitleLinkCssClass() As String
        Get
            Return _DimensionTitleLinkCssClass
        End Get
        Set(ByVal Value As String)
            _DimensionTitleLinkCssClass = Value
        End Set
    End Property

    Private _MemberLinkCssClass As String
    Public Property MemberLinkCssClass() As String
        Get
            Return _MemberLinkCssClass
        End Get
        Set(ByVal Value As String)
            _MemberLinkCssClass = Value
        End Set
    End Property

    Private _FilterTreeTitleCssClass As String
    Public Property FilterTreeTitleCssClass() As String
        Get
            Return _FilterTreeTitleCssClass
        End Get
        Set(ByVal Value As String)
            _FilterTreeTitleCssClass = Value
        End Set
    End Property

    Private _FilterTreePanCssClass As String
    Public Property FilterTreePanCssClass() As String
        Get
            Return _FilterTreePanCssClass
        End Get
        Set(ByVal Value As String)
            _FilterTreePanCssClass = Value
        End Set
    End Property

    Private _FilterTreePanParentCssClass As String
    Public Property FilterTreePanParentCssClass() As String
        Get
            Return _FilterTreePanParentCssClass
        End Get
        Set(ByVal Value As String)
            _FilterTreePanParentCssClass = Value
        End Set
    End Property

    Private _FilterTreeControlCssClass As String
    Public Property FilterTreeControlCssClass() As String
        Get
            Return _FilterTreeControlCssClass
        End Get
        Set(ByVal Value As String)
            _FilterTreeControlCssClass = Value
        End Set
    End Property

End Class
