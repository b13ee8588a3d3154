' Renders an ASP.NET composite control that shows either a pivot grid or, while a filter is being
' picked, a filter tree, and swaps between the two on postbacks. CreateChildControls chooses the
' view. When no filter dimension is current, it refreshes the PivotTable from its data source and
' builds the grid through Display. Otherwise it builds a FilterTree. Click handlers mark a
' member's action or push or pop a drill stack, then rebuild the children. The PivotTable (with
' its data cleared), the filter dimension and the member tree survive postbacks in control state,
' while lazily loaded tree nodes and the ID counter pass through two session keys that
' LoadControlState reads and then clears.
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Collections
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic


''' <summary>
''' The control is sealed. Its children are rebuilt from scratch whenever the view changes, so the
''' control keeps no child tree of its own between requests.
''' </summary>
<Serializable()> _
<ToolboxData("<{0}:PivotTableControl runat=server></{0}:PivotTableControl>") _
> _
<ToolboxBitmap(GetType(PivotTableControl), "PivotTableControl.bmp")> _
Public NotInheritable Class PivotTableControl
    Inherits CompositeControl

    Implements INamingContainer

    ''' <summary>
    ''' Holds the table built by the latest CreateChildControls run, which is either the grid or the
    ''' filter tree. Render writes it directly. In design mode CreateChildControls builds nothing,
    ''' this stays Nothing, and the base Render shows the placeholder.
    ''' </summary>
    Private mTable As Table

    ''' <summary>
    ''' TreeView_Load sets this field from the filter tree's TreeView. FilterConfirm reads its
    ''' selection and checked nodes, so the tree must have loaded earlier in the same request.
    ''' </summary>
    Private mTreeView As TreeView

    ''' <summary>
    ''' Created in Init and re-added after every Controls.Clear. The fixed ID keeps its client ID
    ''' the same across rebuilds, so posted scroll values land in the same field.
    ''' </summary>
    Private mhdnScrollLeft As HiddenField

    ''' <summary>
    ''' Pairs with the left field. ScrollTopClientRefString exposes its client reference for script.
    ''' </summary>
    Private mhdnScrollTop As HiddenField

    ''' <summary>
    ''' The session keys join a fixed prefix, the control ID and the page path, so controls on
    ''' other pages keep separate session slots. Init sets them, once the ID and the request are
    ''' known.
    ''' </summary>
    Private mCurrFilterMembersSessionID As String
    ''' <summary>
    ''' Carries the next member-ID counter between TreeNodePopulate calls and the following
    ''' LoadControlState.
    ''' </summary>
    Private mManageIDSessionID As String

    ''' <summary>
    ''' True only in the request where a filter link was clicked. Init resets it on every request,
    ''' and it is handed to FilterTree.
    ''' </summary>
    Private mblnClickFilter As Boolean = False

    ''' <summary>
    ''' Does nothing; children are built lazily by CreateChildControls.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Writes a fixed placeholder table. It is reached only through the base Render, which runs
    ''' when mTable is Nothing.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim dbg As String = "<Table  height='100%' width='100%' border='1'><tr><td>ePivotTable</td></tr></Table>"
        output.Write(dbg)
    End Sub

    ''' <summary>
    ''' RegisterRequiresControlState is what makes LoadControlState and SaveControlState run. The
    ''' session keys are computed here because Init precedes LoadControlState, which needs them.
    ''' </summary>
    Private Sub ePivotTable_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Page.RegisterRequiresControlState(Me)

        mblnClickFilter = False
        ' For example, an ID of Pivot1 on /reports/sales.aspx gives the prefix followed by
        ' "Pivot1/reports/sales.aspx".
        mCurrFilterMembersSessionID = "_LIOKJYTH675B436Ki99_6hgg6_" + Me.ID + Context.Request.Url.AbsolutePath
        mManageIDSessionID = "_JYHGRFV876545JUJ_i7uhy_" + Me.ID + Context.Request.Url.AbsolutePath

        Me.mhdnScrollTop = New HiddenField
        Me.mhdnScrollTop.ID = "ScrollTop"

        Me.mhdnScrollLeft = New HiddenField
        Me.mhdnScrollLeft.ID = "ScrollLeft"
    End Sub

    ''' <summary>
    ''' EnsureChildControls builds the children only when no handler or DataBind has already set
    ''' ChildControlsCreated, so a plain GET still gets a grid.
    ''' </summary>
    Private Sub ePivotTable_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Me.EnsureChildControls()
    End Sub


    ''' <summary>
    ''' May run several times in one request, from DataBind and from each click handler, and each
    ''' run discards and rebuilds the whole child tree.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        If Not Me.DesignMode Then

            ' Image URLs point at resources embedded in this assembly and are set on the
            ' PivotTable before it is initialised.
            PivotTable.FilterImageURL = Page.ClientScript.GetWebResourceUrl(Me.GetType, "filter.gif")
            PivotTable.DrillUpImageURL = Page.ClientScript.GetWebResourceUrl(Me.GetType, "drillup.gif")
            PivotTable.ExpandImageURL = Page.ClientScript.GetWebResourceUrl(Me.GetType, "expand.gif")
            PivotTable.ShrinkImageURL = Page.ClientScript.GetWebResourceUrl(Me.GetType, "shrink.gif")
            PivotTable.CloseImageURL = Page.ClientScript.GetWebResourceUrl(Me.GetType, "close.gif")

            PivotTable.InitePivotTable()

            Controls.Clear()

            ' Clearing child state after Controls.Clear stops saved state from an earlier child
            ' tree being applied to newly built children that reuse the same IDs.
            ClearChildState()
            ClearChildViewState()


            Me.Controls.Add(mhdnScrollTop)
            Me.Controls.Add(mhdnScrollLeft)

            ' No current filter dimension means the grid view. A value set by
            ' FilterLinkButton_Click switches to the filter tree until FilterConfirm clears it.
            If (CurrFilterDimension Is Nothing) Then

                Page.ClientScript.RegisterClientScriptResource(Me.GetType, "PivotTable.js")

                ' Reloads data on every build, because SaveControlState clears the data before
                ' saving.
                PivotTable.DataSource.Refresh(PivotTable)

                Dim display As Display = New Display(Me)

                display.ShrinkImageURL = PivotTable.ShrinkImageURL
                display.ExpandImageURL = PivotTable.ExpandImageURL

                mTable = display.ToTable

                Me.Controls.Add(mTable)

            Else

                Page.ClientScript.RegisterClientScriptResource(Me.GetType, "FilterTree.js")

                ' The tree receives the click flag, so it can tell a first opening from a later
                ' postback inside the tree.
                Dim FilterTree As New FilterTree(Me, CurrFilterDimension, CurrFilterMemberTree, mblnClickFilter)

                mTable = FilterTree.ToTable

                Me.Controls.Add(mTable)

            End If

            MyBase.CreateChildControls()

            ' Setting this stops the PreRender EnsureChildControls call from building the children
            ' a second time.
            Me.ChildControlsCreated = True

        End If

    End Sub

    ''' <summary>
    ''' Writes the two hidden fields and then the table without the base wrapper tag. The fields
    ''' come first so that script can find them when the table loads.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Not mTable Is Nothing Then
            mhdnScrollLeft.RenderControl(writer)
            mhdnScrollTop.RenderControl(writer)
            mTable.RenderControl(writer)
        Else
            MyBase.Render(writer)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the children even if they already exist, and then lets the base class bind them.
    ''' </summary>
    Public Overrides Sub DataBind()
        CreateChildControls()
        MyBase.DataBind()
    End Sub

    ''' <summary>
    ''' Slot order must match SaveControlState: 0 is base state, 1 the PivotTable, 2 the filter
    ''' dimension and 3 the member tree. Nothing here runs when no state was saved.
    ''' </summary>
    Protected Overrides Sub LoadControlState(ByVal savedState As Object)
        If Not savedState Is Nothing Then
            Dim myState As ArrayList = CType(savedState, ArrayList)
            MyBase.LoadControlState(myState(0))

            ' Replaces the default new PivotTable with the one saved on the previous request.
            PivotTable = CType(myState(1), PivotTable)

            If Not Page.Session(mManageIDSessionID) Is Nothing Then
                ' Restores the ID counter saved by TreeNodePopulate, so IDs given out after
                ' this postback do not collide with ones already in the member tree. CurrID only
                ' moves the shared counter forward.
                gManageID.CurrID = CType(Page.Session(mManageIDSessionID), Integer)
                Page.Session(mManageIDSessionID) = Nothing
            End If

            CurrFilterDimension = CType(myState(2), Dimension)

            ' TreeNodePopulate writes the expanded tree to session, which makes that copy newer
            ' than slot 3. It wins, and the key is then cleared so later requests fall back to
            ' control state.
            If Not Page.Session(mCurrFilterMembersSessionID) Is Nothing Then
                CurrFilterMemberTree = CType(Page.Session(mCurrFilterMembersSessionID), MemberCollection)
                Page.Session(mCurrFilterMembersSessionID) = Nothing
            Else
                CurrFilterMemberTree = CType(myState(3), MemberCollection)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs after PreRender, when the children already hold the values to render. ClearData
    ''' therefore keeps the data out of the saved state, and Refresh reloads it on the next build.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Dim myState As New ArrayList()

        myState.Add(MyBase.SaveControlState())
        PivotTable.ClearData()
        myState.Add(PivotTable)

        myState.Add(CurrFilterDimension)

        myState.Add(CurrFilterMemberTree)

        Return myState
    End Function


    ''' <summary>
    ''' Each request starts with a fresh instance, which LoadControlState replaces on postbacks.
    ''' </summary>
    Private _PivotTable As PivotTable = New PivotTable

    Public Property PivotTable() As PivotTable
        Get
            Return _PivotTable
        End Get
        Set(ByVal Value As PivotTable)
            _PivotTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means grid mode. Otherwise it holds the dimension whose filter is being edited.
    ''' </summary>
    Private _CurrFilterDimension As Dimension

    Private Property CurrFilterDimension() As Dimension
        Get
            Return _CurrFilterDimension
        End Get
        Set(ByVal Value As Dimension)
            _CurrFilterDimension = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the member hierarchy shown in the filter tree. Its members are found by ID when a
    ''' filter is confirmed and when nodes are expanded.
    ''' </summary>
    Private _CurrFilterMemberTree As MemberCollection

    Friend Property CurrFilterMemberTree() As MemberCollection
        Get
            Return _CurrFilterMemberTree

        End Get
        Set(ByVal Value As MemberCollection)
            _CurrFilterMemberTree = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins the parent's ID and the field's client ID. For example, a parent form1 and client ID
    ''' Pivot1_ScrollTop give "form1.Pivot1_ScrollTop". It needs a parent with an ID.
    ''' </summary>
    Friend ReadOnly Property ScrollTopClientRefString() As String
        Get
            Return Parent.ID & "." & mhdnScrollTop.ClientID
        End Get
    End Property

    Friend ReadOnly Property ScrollLeftClientRefString() As String
        Get
            Return Parent.ID & "." & mhdnScrollLeft.ClientID
        End Get
    End Property

    ''' <summary>
    ''' False on every request unless a row drill handler sets it.
    ''' </summary>
    Private _ResetScrollTop As Boolean = False

    Friend ReadOnly Property ResetScrollTop() As Boolean
        Get
            Return _ResetScrollTop
        End Get
    End Property

    ''' <summary>
    ''' Set only by the column branches of the drill handlers.
    ''' </summary>
    Private _ResetScrollLeft As Boolean = False

    Friend ReadOnly Property ResetScrollLeft() As Boolean
        Get
            Return _ResetScrollLeft
        End Get
    End Property


    ''' <summary>
    ''' Takes the member ID from the button's MemberID attribute, searches the whole PivotTable,
    ''' marks the member for expansion and rebuilds so the grid reflects it.
    ''' </summary>
    Friend Sub ExpandImageButton_Click(ByVal [source] As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim Member As Member = PivotTable.FindMember(CType(CType([source], ImageButton).Attributes("MemberID"), Integer))

        Member.Action = EnumAction.emExpand

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Mirrors the expand handler but marks the member for shrinking.
    ''' </summary>
    Friend Sub ShrinkImageButton_Click(ByVal [source] As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim Member As Member = PivotTable.FindMember(CType(CType([source], ImageButton).Attributes("MemberID"), Integer))

        Member.Action = EnumAction.emShrink

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Looks for the member in the column tree first. If it is there, it pops the column drill
    ''' stack and asks for a left scroll reset. Otherwise it looks in the row tree, pops that stack
    ''' and asks for a top reset. The pop removes the stack top whichever member was clicked.
    ''' </summary>
    Friend Sub DrillUpImageButton_Click(ByVal [source] As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim Member As Member = PivotTable.ColDimensionTree.MemberSet.FindMember(CType(CType([source], ImageButton).Attributes("MemberID"), Integer))

        If Not Member Is Nothing Then
            PivotTable.ColDimensionTree.MemberSet.RootMember.Pop()
            _ResetScrollLeft = True
        Else
            Member = PivotTable.RowDimensionTree.MemberSet.FindMember(CType(CType([source], ImageButton).Attributes("MemberID"), Integer))
            PivotTable.RowDimensionTree.MemberSet.RootMember.Pop()
            _ResetScrollTop = True
        End If
        Member.Action = EnumAction.emDrillUp

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Pushes the clicked member onto the drill stack of the tree that holds it, checking columns
    ''' before rows, and resets that axis's scroll.
    ''' </summary>
    Friend Sub DrillDownLinkButton_Click(ByVal [source] As Object, ByVal e As System.EventArgs)
        Dim Member As Member = PivotTable.ColDimensionTree.MemberSet.FindMember(CType(CType([source], LinkButton).Attributes("MemberID"), Integer))

        If Not Member Is Nothing Then
            PivotTable.ColDimensionTree.MemberSet.RootMember.Push(Member)
            _ResetScrollLeft = True
        Else
            Member = PivotTable.RowDimensionTree.MemberSet.FindMember(CType(CType([source], LinkButton).Attributes("MemberID"), Integer))
            PivotTable.RowDimensionTree.MemberSet.RootMember.Push(Member)
            _ResetScrollTop = True
        End If

        Member.Action = EnumAction.emDrillDown

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Enters filter mode. The member tree is loaded with the dimension's current filter members,
    ''' and both session keys are emptied so that nodes and an ID counter left from an earlier
    ''' filter are not carried over.
    ''' </summary>
    Friend Sub FilterLinkButton_Click(ByVal [source] As Object, ByVal e As System.EventArgs)
        CurrFilterDimension = GetFilterDimensionByID(CType(CType([source], LinkButton).Attributes("DimensionID"), Integer))

        CurrFilterMemberTree = PivotTable.DataSource.GetFilterTree(CurrFilterDimension, CurrFilterDimension.FilterMembers, PivotTable)

        Page.Session(mCurrFilterMembersSessionID) = Nothing
        Page.Session(mManageIDSessionID) = Nothing

        mblnClickFilter = True

        CreateChildControls()
    End Sub

    Friend Sub TreeView_Load(ByVal sender As Object, ByVal e As EventArgs)
        mTreeView = CType(sender, TreeView)
    End Sub

    ''' <summary>
    ''' Fills a node's children on demand. The session copy of the tree is preferred because it
    ''' holds nodes loaded by earlier expansions. With no stored counter, IDs start at a fresh
    ''' gManageID.NewID; otherwise they start one past the stored value.
    ''' </summary>
    Friend Sub TreeView_TreeNodePopulate(ByVal [source] As Object, ByVal e As TreeNodeEventArgs)

        Dim CurrMember As Member
        Dim FilterMembers As MemberCollection

        If Page.Session(mCurrFilterMembersSessionID) Is Nothing Then
            FilterMembers = CurrFilterMemberTree
        Else
            FilterMembers = CType(Page.Session(mCurrFilterMembersSessionID), MemberCollection)
        End If

        Dim ManageID As Integer
        If Page.Session(mManageIDSessionID) Is Nothing Then
            ManageID = gManageID.NewID
        Else
            ManageID = CType(Page.Session(mManageIDSessionID) + 1, Integer)
        End If

        CurrMember = FilterMembers.FindByID(CType(e.Node.Value, Integer))

        ' Children are fetched only once per member, so collapsing and re-expanding reuses them.
        If CurrMember.Children.Count = 0 Then
            CurrMember.Children = PivotTable.DataSource.GetChildren(CurrMember, _
                                                                    CType(ManageID, Integer), PivotTable)
        End If

        Dim FilterTree As New FilterTree(Me, CurrFilterDimension, CurrFilterMemberTree, mblnClickFilter)

        FilterTree.CreateTreeNodes(e.Node.ChildNodes, CurrMember.Children)

        Page.Session(mCurrFilterMembersSessionID) = FilterMembers
        ' The stored counter is the start ID plus the child count. For example, a stored 40 and 5
        ' children give a start of 41 and a new value of 46, so the next expansion starts at 47.
        Page.Session(mManageIDSessionID) = CInt(ManageID + CurrMember.Children.Count)

    End Sub

    ''' <summary>
    ''' A single click on a node applies a one-member filter, and the grid is rebuilt.
    ''' </summary>
    Friend Sub TreeView_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs)
        FilterConfirm(False)

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' The OK button applies every checked node as the filter.
    ''' </summary>
    Friend Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        FilterConfirm(True)

        CreateChildControls()
    End Sub

    ''' <summary>
    ''' Replaces the filter members of the dimension found by ID in the PivotTable, not those of
    ''' CurrFilterDimension itself. An empty selection leaves the filter with no members. Clearing
    ''' CurrFilterDimension at the end makes the next build show the grid.
    ''' </summary>
    Private Sub FilterConfirm(ByVal ClickButtonOK As Boolean)

        Dim FilterMembersID As ArrayList

        Dim CurrMember As Member

        Dim FilterDimension As Dimension = GetFilterDimensionByID(CurrFilterDimension.ID)

        If Not ClickButtonOK Then
            FilterMembersID = New ArrayList
            If mTreeView.SelectedValue <> "" Then
                FilterMembersID.Add(mTreeView.SelectedValue)
            End If
        Else
            FilterMembersID = GetCheckedNodes(mTreeView.Nodes)
        End If

        FilterDimension.FilterMembers.Clear()

        For i As Integer = 0 To FilterMembersID.Count - 1
            ' Node values are member IDs, resolved against the tree shown to the user.
            CurrMember = CurrFilterMemberTree.FindByID(CType(FilterMembersID(i), Integer))
            FilterDimension.FilterMembers.Add(CurrMember)
        Next

        CurrFilterDimension = Nothing

    End Sub

    ''' <summary>
    ''' Searches the filter dimensions, then the row dimensions, then the column dimensions, so the
    ''' first match wins. It returns Nothing when no list holds the ID.
    ''' </summary>
    Private Function GetFilterDimensionByID(ByVal DimensinID As Integer) As Dimension
        Dim FilterDimension As Dimension

        FilterDimension = PivotTable.FilterDimensions.GetByDimensionID(DimensinID)

        If FilterDimension Is Nothing Then
            FilterDimension = PivotTable.RowDimensionTree.Dimensions.GetByDimensionID(DimensinID)
            If FilterDimension Is Nothing Then
                FilterDimension = PivotTable.ColDimensionTree.Dimensions.GetByDimensionID(DimensinID)
            End If
        End If

        Return FilterDimension

    End Function

    ''' <summary>
    ''' Like every CSS class property below, this one is kept only in a field and not in view or
    ''' control state. A value set in code therefore lasts one request, while a value in markup is
    ''' applied again on each request.
    ''' </summary>
    Private _FilterRegionCssClass As String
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

    ''' <summary>
    ''' The public name ends in a doubled s while its field does not; markup must use the property
    ''' name as written.
    ''' </summary>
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

    ''' <summary>
    ''' The column title classes apply only to the grid view.
    ''' </summary>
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

    ''' <summary>
    ''' The FilterTree classes affect only the filter view, which is built while a filter dimension
    ''' is current.
    ''' </summary>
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

    ''' <summary>
    ''' The last of the filter-view classes; nothing here reads it, so its effect depends on the
    ''' views that receive this control.
    ''' </summary>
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
