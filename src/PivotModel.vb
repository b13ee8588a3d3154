' Defines the dimension model for pivot axes. A Dimension holds its name, caption, hierarchy name,
' level list, filter members, an All member and display switches. It can be chained to a nested
' Dimension through Child, which also records the back link on that child. A DimensionTree groups
' its dimensions with the set of members they produce. Chains are searched from the top down: Find
' here matches by hierarchy, and DimensionCollection.GetByDimensionID matches by ID.
Imports Microsoft.VisualBasic

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : Dimension
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 维度
''' </summary>	
''' <remarks>
''' 1、连接维度的最上面一定有All成员，但构造时并不一定有所有层次的All成员
''' All成员只是用来充作左上角的全ALL成员的单元格，单元格中包括行高、列宽的属性
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class Dimension

    Private _ID As Integer
    ''' <summary>
    ''' only内部使用
    ''' </summary>
    Friend ReadOnly Property ID() As Integer
        Get
            Return Me._ID
        End Get
    End Property

    ''' <summary>
    ''' 维度名称
    ''' </summary>
    Private _Caption As String
    Public Property Caption() As String
        Get
            Return _Caption
        End Get
        Set(ByVal Value As String)
            _Caption = Value
        End Set
    End Property

    ''' <summary>
    ''' 维度标识
    ''' </summary>
    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' 维度层次
    ''' </summary>
    Private _Hierarchy As String
    Public Property Hierarchy() As String
        Get
            Return _Hierarchy
        End Get
        Set(ByVal Value As String)
            _Hierarchy = Value
        End Set
    End Property

    ''' <summary>
    ''' 维的全部成员
    ''' 连接维度只支持一个全部成员：例如雇员维度
    ''' </summary>	
    Private _AllMember As New Member(gManageID.NewID)
    ''' <summary>
    ''' The All member is created with the dimension and takes its ID from gManageID.NewID at that
    ''' moment, so each Dimension holds its own All member object.
    ''' </summary>
    Public ReadOnly Property AllMember() As Member
        Get
            Return Me._AllMember
        End Get
    End Property

    ''' <summary>
    ''' 普通属性: 维度的级别集合，不支持连接维度(所谓连接维度就是相同属性的不同维度,例如雇员维度)
    ''' </summary>	
    Private _Levels As New LevelCollection
    Public ReadOnly Property Levels() As LevelCollection
        Get
            Return Me._Levels
        End Get
    End Property

    ''' <summary>
    ''' 连接维度属性: 仅设置该属性，不设置父维度(设置该属性时，会自动设置关联子维度的ParentDimension属性)
    ''' </summary>
    Private _Child As Dimension
    Public Property Child() As Dimension
        Get
            Return Me._Child
        End Get
        Set(ByVal Value As Dimension)
            ' Only the forward link is stored here; the child's Parent is filled through
            ' SetParent. Assigning Nothing throws at SetParent, and a previous child keeps its
            ' Parent pointing here.
            Me._Child = Value
            Value.SetParent(Me)
        End Set
    End Property

    ''' <summary>
    ''' 连接维度属性: 父维度
    ''' </summary>	
    Private _Parent As Dimension
    Friend ReadOnly Property Parent() As Dimension
        Get
            Return Me._Parent
        End Get
    End Property
    ''' <summary>
    ''' Called by the Child setter; the value is stored as given, with no check that the two ends of
    ''' the link agree.
    ''' </summary>
    Friend Sub SetParent(ByRef value As Dimension)
        Me._Parent = value
    End Sub

    Private _FilterMembers As New MemberCollection
    ''' <summary>
    ''' The setter replaces the whole collection; the first, empty one has no Parent or Dimension
    ''' set.
    ''' </summary>
    Public Property FilterMembers() As MemberCollection
        Get
            Return _FilterMembers
        End Get
        Set(ByVal Value As MemberCollection)
            _FilterMembers = Value
        End Set
    End Property

    Private _SingleSelect As Boolean = False
    Public Property SingleSelect() As Boolean
        Get
            Return _SingleSelect
        End Get
        Set(ByVal value As Boolean)
            _SingleSelect = value
        End Set
    End Property

    Friend Function Find(ByVal Hierarchy As String) As Dimension
        ' Starts at this dimension itself and then follows Child; it returns the first dimension
        ' whose Hierarchy equals the argument, or Nothing once the chain ends. For A with Child B,
        ' Find(B.Hierarchy) checks A, then B.
        Dim Dim1 As Dimension = Me
        Do While Dim1 IsNot Nothing
            If Dim1.Hierarchy = Hierarchy Then Return Dim1
            Dim1 = Dim1.Child
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' New
    ''' </summary>	
    Friend Sub New(ByVal ID As Integer)
        Me._ID = ID
    End Sub

    ''' <summary>
    ''' Private, so code outside the class must give an ID through the Friend constructor.
    ''' </summary>
    Private Sub New()

    End Sub

    Private _SingleColumn As Boolean = False
    ''' <summary>
    ''' 单列
    ''' </summary>
    ''' <remarks>
    ''' 如果是单列，则忽略 BeforeSubtotal，SubTotal
    ''' 单列不能嵌套
    ''' </remarks>
    Public Property SingleColumn() As Boolean
        Get
            Return _SingleColumn
        End Get
        Set(ByVal value As Boolean)
            ' Turning SingleColumn on forces the before-total flag to True, while turning it off
            ' leaves that flag as it was.
            _SingleColumn = value
            '2005-10-1 加入SingleColumn始终BeforeSubtotal 
            If _SingleColumn Then
                _BeforeSubtotal = True
            End If
        End Set
    End Property

    Private _BeforeSubtotal As Boolean = False
    ''' <summary>
    ''' 是否在总计之前出现
    ''' </summary>
    Public Property Beforetotal() As Boolean
        Get
            Return _BeforeSubtotal
        End Get
        Set(ByVal value As Boolean)
            ' While SingleColumn is True, any assignment here raises error 10000, even an
            ' assignment of True. Beforetotal must therefore be set before SingleColumn is turned
            ' on, or after it is turned off again.
            If SingleColumn Then
                Err.Raise(10000, , "SingleColumn is true")
            End If
            _BeforeSubtotal = value
        End Set
    End Property

    Private _Total As Boolean = True
    ''' <summary>
    ''' 是否有总计
    ''' </summary>
    Public Property Total() As Boolean
        Get
            Return _Total
        End Get
        Set(ByVal value As Boolean)
            _Total = value
        End Set
    End Property


End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : DimensionTree
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 代表一棵维树,例如行轴或列轴
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class DimensionTree

    Private _ID As Integer
    ''' <summary>
    ''' only内部使用
    ''' </summary>
    Friend ReadOnly Property ID() As Integer
        Get
            Return Me._ID
        End Get
    End Property

    ''' <summary>
    ''' 组成本维树的每个维度
    ''' </summary>	
    Private _Dimensions As New DimensionCollection
    ''' <summary>
    ''' A read-only reference; dimensions are added to this collection in place.
    ''' </summary>
    Public ReadOnly Property Dimensions() As DimensionCollection
        Get
            Return Me._Dimensions
        End Get
    End Property

    ''' <summary>
    ''' 本维树包含的所有成员
    ''' </summary>	
    Private _MemberSet As New MemberSet
    Public ReadOnly Property MemberSet() As MemberSet
        Get
            Return Me._MemberSet
        End Get
    End Property

    ''' <summary>
    ''' New
    ''' </summary>	
    Friend Sub New(ByVal ID As Integer)
        ' Sets the ID of the tree; Dimensions and MemberSet are created empty together with the
        ' object.
        Me._ID = ID
    End Sub

    ''' <summary>
    ''' A private parameterless constructor, so outside code cannot create a tree without an ID.
    ''' </summary>
    Private Sub New()

    End Sub


End Class
