''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : Member
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 成员对象,是Dimension的Level的成员实例
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class Member

    ''' <summary>
    ''' 成员唯一编号
    ''' </summary>	
    Private _ID As Integer

    ''' <summary>
    ''' 名称
    ''' </summary>
    Private _Caption As String
    ''' <summary>
    ''' 名称
    ''' </summary>
    Public Property Caption() As String
        Get
            Return _Caption
        End Get
        Set(ByVal Value As String)
            _Caption = Value
        End Set
    End Property

    ''' <summary>
    ''' 标识
    ''' </summary>
    Private _Name As String
    ''' <summary>
    ''' 标识
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Unique name
    ''' </summary>
    Private _UniqueName As String
    ''' <summary>
    ''' Unique name
    ''' </summary>
    Public Property UniqueName() As String
        Get
            Return _UniqueName
        End Get
        Set(ByVal Value As String)
            _UniqueName = Value
        End Set
    End Property

    ''' <summary>
    ''' 级别的标识(不是Caption)
    ''' </summary>
    Private _LevelName As String
    ''' <summary>
    ''' 级别的标识(不是Caption)
    ''' </summary>
    Friend Property LevelName() As String
        Get
            Return _LevelName
        End Get
        Set(ByVal Value As String)
            _LevelName = Value
        End Set
    End Property


    ''' <summary>
    ''' 子成员集合
    ''' </summary>
    Private _Children As New MemberCollection
    ''' <summary>
    ''' 子成员集合
    ''' </summary>
    Friend Property Children() As MemberCollection
        Get
            ' The first collection has no Parent, and MemberCollection.Add copies the collection's
            ' Parent into each added member. Members added to it before the setter runs therefore
            ' get a Parent of Nothing.
            Return _Children
        End Get
        Set(ByVal Value As MemberCollection)
            ' Replacing the collection links it back: its Parent and the Parent of each of its
            ' members become this member. Passing Nothing throws at Value.Parent, and members of
            ' the replaced collection keep their old Parent.
            _Children = Value

            '设置父成员
            Value.Parent = Me
            Dim Member As Member
            For Each Member In Value
                Member.Parent = Me
            Next

        End Set
    End Property

    ''' <summary>
    ''' 父成员集合，同一个父成员集合的成员一定也是兄弟成员
    ''' </summary>
    Private _ParentMembers As MemberCollection
    ''' <summary>
    ''' 父成员集合，同一个父成员集合的成员一定也是兄弟成员
    ''' </summary>	
    Friend Property ParentMembers() As MemberCollection
        Get
            ' GetRootMembers reads this only on the topmost member reached through Parent, so root
            ' members need it set for that lookup to return a collection.
            Return _ParentMembers
        End Get
        Set(ByVal Value As MemberCollection)
            _ParentMembers = Value
        End Set
    End Property


    ''' <summary>
    ''' 父成员
    ''' </summary>
    Private _Parent As Member
    ''' <summary>
    ''' 父成员
    ''' </summary>
    Friend Property Parent() As Member
        Get
            Return _Parent
        End Get
        Set(ByVal Value As Member)
            _Parent = Value
        End Set
    End Property

    ''' <summary>
    ''' 标识是否扩展到子级维度
    ''' </summary>
    Private _Action As EnumAction = EnumAction.emNoSet
    ''' <summary>
    ''' 标识是否扩展到子级维度
    ''' </summary>
    Friend Property Action() As EnumAction
        Get
            Return _Action
        End Get
        Set(ByVal Value As EnumAction)
            _Action = Value
        End Set
    End Property


    ''' <summary>
    ''' 仅在Action表示Expand or NonExpand时有效
    ''' </summary>
    Private _HasDimensionChild As Boolean
    ''' <summary>
    ''' 仅在Action表示Expand or NonExpand时有效
    ''' </summary>
    Friend Property HasDimensionChild() As Boolean
        Get
            Return _HasDimensionChild
        End Get
        Set(ByVal Value As Boolean)
            _HasDimensionChild = Value
        End Set
    End Property


    ''' <summary>
    ''' 成员深度
    ''' </summary>
    Private _Depth As Integer
    ''' <summary>
    ''' 成员深度
    ''' </summary>
    Friend Property Depth() As Integer
        Get
            ' Filled by MemberCollection.GetDepthAndExtent during Refresh. It counts from 1 at the
            ' top of the outermost dimension and goes on counting through nested dimensions.
            Return _Depth
        End Get
        Set(ByVal Value As Integer)
            _Depth = Value
        End Set
    End Property

    ''' <summary>
    ''' 子成员的个数
    ''' </summary>
    Private _ChildCount As Integer
    ''' <summary>
    ''' 子成员的个数
    ''' </summary>
    Friend Property ChildCount() As Integer
        Get
            ' Despite the name, GetDepthAndExtent stores here the number of all descendants, not
            ' only direct children. A member with two children that each have three children gets
            ' 2 + 3 + 3 = 8.
            Return _ChildCount
        End Get
        Set(ByVal Value As Integer)
            _ChildCount = Value
        End Set
    End Property


    ''' <summary>
    ''' 临时字符串
    ''' </summary>
    Private _Tag As String
    ''' <summary>
    ''' 临时字符串
    ''' </summary>
    Friend Property Tag() As String
        Get
            ' Scratch text matched by MemberCollection.FindByTag, which wraps it in commas so it
            ' can hold a comma-separated list.
            Return _Tag
        End Get
        Set(ByVal Value As String)
            _Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' 临时整数
    ''' </summary>
    Private _TagInt As Integer
    ''' <summary>
    ''' 临时整数
    ''' </summary>
    Friend Property TagInt() As Integer
        Get
            Return _TagInt
        End Get
        Set(ByVal Value As Integer)
            _TagInt = Value
        End Set
    End Property

    Friend Sub New(ByVal ID As Integer)
        _ID = ID
    End Sub

    Private Sub New()

    End Sub

    Friend ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' 获得根级成员集合
    ''' </summary>
    Friend Function GetRootMembers() As MemberCollection
        Dim Member As Member = Me
        ' Climbs Parent links to the topmost member and returns the collection recorded as its
        ' ParentMembers, or Nothing if that was never set.
        Do While Member.Parent IsNot Nothing
            Member = Member.Parent
        Loop
        Return Member.ParentMembers
    End Function
End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MemberCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Member Collection
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class MemberCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As Member
        Get
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Member)
            Me.List(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' 父成员
    ''' </summary>	
    Private _Parent As Member
    ''' <summary>
    ''' 父成员
    ''' </summary>	
    Public Property Parent() As Member
        Get
            Return _Parent
        End Get
        Set(ByVal Value As Member)
            ' Copied into each member passed to Add or Insert, so it should be set before members
            ' are added.
            _Parent = Value
        End Set
    End Property


    ''' <param name="value">Member.Action != EnumAction.Members</param>
    Public Sub Add(ByRef value As Member)
        ' The member is stored first and then its Parent is overwritten with this collection's
        ' Parent; its ParentMembers is not touched.
        Me.List.Add(value)
        value.Parent = Me.Parent
    End Sub

    Friend Sub Add(ByRef values As MemberCollection)
        Dim Member As Member
        ' Members stay in the source collection too; each one is appended in order and given this
        ' collection's Parent.
        For Each Member In values
            Me.List.Add(Member)
            Member.Parent = Me.Parent
        Next

    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Member)
        Me.List.Insert(Index, value)
        value.Parent = Me.Parent
    End Sub

    Public Sub Remove(ByRef value As Member)
        ' The removed member keeps its Parent, and CollectionBase throws ArgumentException if the
        ' member is not in the list.
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Member) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Member) As Integer
        Return Me.List.IndexOf(value)
    End Function


    Friend Function FindByTag(ByVal Tag As String) As Member
        Dim Member As Member, FindMember As Member
        For Each Member In Me.List
            ' Matching is a substring test against the member's tag wrapped in commas, so the
            ' caller decides how exact it is. Searching for ",7," finds 7 inside a tag of "3,7"
            ' (",3,7,") but not inside "17".
            If InStr("," & Member.Tag & ",", Tag) > 0 Then
                Return Member
            End If
            ' Depth-first and pre-order: a member is tested before its own descendants, and its
            ' whole subtree is searched before the next sibling.
            FindMember = Member.Children.FindByTag(Tag)
            If FindMember IsNot Nothing Then
                Return FindMember
            End If
        Next
        ' Reached only when nothing matched, so this returns Nothing, which is also the result for
        ' an empty collection.
        Return FindMember
    End Function

    Friend Function FindByID(ByVal MemberID As Integer) As Member
        Dim Member As Member, FindMember As Member
        For Each Member In Me.List
            ' The first match in pre-order wins, so a duplicate ID deeper in the tree or later in
            ' the list is never returned.
            If MemberID = Member.ID Then
                Return Member
            End If
            FindMember = Member.Children.FindByID(MemberID)
            If FindMember IsNot Nothing Then
                Return FindMember
            End If
        Next
        Return FindMember
    End Function

    Friend Function FindByUniqueName(ByVal UniqueName As String) As Member
        Dim Member As Member, FindMember As Member
        For Each Member In Me.List
            If UniqueName = Member.UniqueName Then
                Return Member
            End If
            FindMember = Member.Children.FindByUniqueName(UniqueName)
            If FindMember IsNot Nothing Then
                Return FindMember
            End If
        Next
        Return FindMember
    End Function

    Friend Sub SetAllTagInt(ByVal TagIntValue As Integer)
        Dim Member As Member
        For Each Member In Me.List
            Member.TagInt = TagIntValue
            ' Writes the whole subtree in pre-order, so after SetAllTagInt(0) the TagInt of every
            ' descendant is 0.
            Member.Children.SetAllTagInt(TagIntValue)
        Next
    End Sub

    ''' <summary>
    ''' 最大深度
    ''' </summary>
    Private _MaxDepth As Integer
    ''' <summary>
    ''' 最大深度
    ''' </summary>
    Friend ReadOnly Property MaxDepth() As Integer
        Get
            Return _MaxDepth
        End Get
    End Property

    ''' <summary>
    ''' 最大广度
    ''' </summary>
    Private _MaxExtent As Integer
    ''' <summary>
    ''' 最大广度
    ''' </summary>
    Friend ReadOnly Property MaxExtent() As Integer
        Get
            Return _MaxExtent
        End Get
    End Property

    Friend Sub Refresh()
        '初始化最大深度、最大广度
        _MaxDepth = 0
        _MaxExtent = 0
        ' _MaxDepth has to start at 0 because GetDepthAndExtent only ever raises it. The return
        ' value, the count of every member in the tree, becomes _MaxExtent, so three top members
        ' with two children each give 3 + 6 = 9.
        _MaxExtent = Me.GetDepthAndExtent(Me)

    End Sub

    Friend Function GetMaxDepth() As Integer
        Dim iMaxDepth As Integer
        ' Reads the Depth values already stored by Refresh and changes nothing, so the result is
        ' only current after a Refresh; an empty collection gives 0.
        Me.GetMaxDepth(Me, iMaxDepth)
        Return iMaxDepth
    End Function


    ''' <summary>
    ''' 获取depth and extent
    ''' </summary>
    Private Function GetDepthAndExtent(ByRef mems As MemberCollection, Optional ByVal DimensionBaseDepth As Integer = 0, Optional ByVal LevelBaseDepth As Integer = 0) As Integer
        Dim mem As Member
        Dim minTotalExtent As Integer
        Dim ChildLevelBaseDepth As Integer

        Dim TotalExtent As Integer = 0
        For Each mem In mems
            ' DimensionBaseDepth counts the levels of all enclosing dimensions, and LevelBaseDepth
            ' counts the steps already taken inside the current one, so a top member gets Depth 1.
            mem.Depth = DimensionBaseDepth + LevelBaseDepth + 1

            If _MaxDepth < mem.Depth Then
                _MaxDepth = mem.Depth
            End If

            ' Every non-empty collection passed in must have its Dimension set, because its Levels
            ' and ID are read below.
            If mem.Children.Dimension IsNot Nothing Then
                '说明该成员是连接维度（比如雇员，一定有下级的子成员）
                If mem.Children.Dimension.ID = mems.Dimension.ID Then
                    ' Children in the same dimension, as in a self-joined hierarchy, keep the same
                    ' dimension base and go one step deeper. A member at Depth 1 with base 0
                    ' passes base 0 and level base 1, so its children get Depth 2.
                    minTotalExtent = DimensionBaseDepth

                    'mem.Depth含义：mem距离它所在的维度根成员的成员几级
                    ChildLevelBaseDepth = mem.Depth - DimensionBaseDepth
                Else
                    ' Children in another dimension, or with no Dimension set, start after all
                    ' levels of this one. With base 0 and a dimension of 2 levels, the children
                    ' get base 2 and Depth 3, whatever the depth of their parent.
                    minTotalExtent = DimensionBaseDepth + mems.Dimension.Levels.Count
                    ChildLevelBaseDepth = 0
                End If
            Else
                minTotalExtent = DimensionBaseDepth + mems.Dimension.Levels.Count
                ChildLevelBaseDepth = 0
            End If

            ' The recursion returns the count of all members below, which becomes this member's
            ' ChildCount and adds to the total for this level.
            mem.ChildCount = Me.GetDepthAndExtent(mem.Children, minTotalExtent, ChildLevelBaseDepth)
            TotalExtent += mem.ChildCount
        Next

        ' Counts the members here plus all their descendants; an empty collection returns 0.
        Return mems.Count + TotalExtent
    End Function

    Private Sub GetMaxDepth(ByRef mems As MemberCollection, ByRef iMaxDepth As Integer)
        Dim mem As Member
        For Each mem In mems
            If iMaxDepth < mem.Depth Then
                iMaxDepth = mem.Depth
            End If
            Me.GetMaxDepth(mem.Children, iMaxDepth)
        Next
    End Sub

    ''' <remarks>
    ''' 复制集合
    ''' </remarks>
    Friend Function Clone() As MemberCollection
        ' A shallow copy: the new collection holds the same Member objects, so a change to a
        ' member shows in both, while adding or removing entries affects only one.
        Dim coll As New MemberCollection
        coll.Parent = Me.Parent
        coll._MaxDepth = Me._MaxDepth
        coll._MaxExtent = Me._MaxExtent
        coll.Dimension = Me.Dimension
        coll.Level = Me.Level

        Dim obj As Member
        For Each obj In Me.List
            ' Goes through List directly rather than the typed Add, so the Parent links of the
            ' members are left as they are.
            coll.List.Add(obj)
        Next

        Return coll

    End Function


    ''' <summary>
    ''' 维度（成员属于的维度）
    ''' </summary>
    Private _Dimension As Dimension
    ''' <summary>
    ''' 维度（成员属于的维度）
    ''' </summary>
    Friend Property Dimension() As Dimension
        Get
            Return _Dimension
        End Get
        Set(ByVal Value As Dimension)
            _Dimension = Value
        End Set
    End Property

    ''' <summary>
    ''' 级别（成员属于的级别）
    ''' </summary>
    Private _Level As Level
    ''' <summary>
    ''' 级别（成员属于的级别）
    ''' </summary>
    Friend Property Level() As Level
        Get
            Return _Level
        End Get
        Set(ByVal Value As Level)
            _Level = Value
        End Set
    End Property


End Class
