''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : Level
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 维度的层次
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class Level

    ''' <summary>
    ''' only内部使用
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' Set once by the Friend constructor; nothing in this class changes it.
    ''' </summary>
    Friend ReadOnly Property ID() As Integer
        Get
            Return Me._ID
        End Get
    End Property

    ''' <summary>
    ''' 级别的标识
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
    '''  级别标题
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
    ''' 满足条件的成员，是否自动扩展到下级
    ''' </summary>	
    Private _InitExpandedMember As Member
    ''' <summary>
    ''' Holds a Member reference rather than a Boolean, whatever its summary says; it stays Nothing
    ''' until a caller assigns one.
    ''' </summary>
    Public Property InitExpandedMember() As Member
        Get
            Return _InitExpandedMember
        End Get
        Set(ByVal Value As Member)
            _InitExpandedMember = Value
        End Set
    End Property

    ''' <summary>
    ''' Outside the class, a Level can only be built through this Friend constructor, which fixes
    ''' its ID.
    ''' </summary>
    Friend Sub New(ByVal ID As Integer)
        Me._ID = ID
    End Sub

    Private Sub New()

    End Sub

End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : LevelCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Level Collection
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class LevelCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Items are stored as Object and converted to Level on read; an index outside 0 to Count - 1
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As Level
        Get
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Level)
            Me.List(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' CollectionBase rejects Nothing through OnValidate but accepts duplicates, so the same Level
    ''' can appear twice.
    ''' </summary>
    Public Sub Add(ByRef value As Level)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Level)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As Level)
        ' Removes only the first matching entry, and throws ArgumentException if the Level is not
        ' in the list.
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Level) As Boolean
        ' Contains and IndexOf compare with Equals; IndexOf returns -1 when the Level is not
        ' present.
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Level) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class
