''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : CellSet
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 数据集
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class CellSet

    ''' <summary>
    ''' ID in collection
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' ID in collection
    ''' </summary>
    Friend ReadOnly Property ID() As Integer
        Get
            ' Fixed by the Friend constructor; nothing in this class changes it afterwards.
            Return Me._ID
        End Get
    End Property


    ''' <summary>
    ''' 数据集对应的单元集合
    ''' </summary>
    Private _Cells As New CellCollection
    ''' <summary>
    ''' 数据集对应的单元集合
    ''' </summary>
    Friend ReadOnly Property Cells() As CellCollection
        Get
            ' A read-only reference: callers fill the returned collection in place rather than
            ' replacing it, so every holder sees the same cells.
            Return Me._Cells
        End Get
    End Property


    ''' <summary>
    ''' 数据集包含的度量集合
    ''' </summary>	
    Private _Measures As New MeasureCollection
    ''' <summary>
    ''' 数据集包含的度量集合
    ''' </summary>	
    Public ReadOnly Property Measures() As MeasureCollection
        Get
            Return Me._Measures
        End Get
    End Property

    Private _ColumnCount As Integer
    ''' <summary>
    ''' column count
    ''' </summary>
    Friend ReadOnly Property ColumnCount() As Integer
        Get
            ' Stays 0 until friend code calls SetColumnCount; nothing here derives it from Cells
            ' or Measures.
            Return _ColumnCount
        End Get
    End Property

    ''' <summary>
    ''' The only way to change ColumnCount; the value is stored as given, with no range check.
    ''' </summary>
    Friend Sub SetColumnCount(ByVal value As Integer)
        _ColumnCount = value
    End Sub

    Friend Sub New(ByVal ID As Integer)
        Me._ID = ID
    End Sub

    ''' <summary>
    ''' A private parameterless constructor, so code outside the class must give an ID through the
    ''' Friend constructor.
    ''' </summary>
    Private Sub New()

    End Sub


End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : CellSetCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' CellSet Collection
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class CellSetCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As CellSet
        Get
            ' The stored item comes back as Object and is converted to CellSet on read; an index
            ' outside 0 to Count - 1 throws ArgumentOutOfRangeException.
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As CellSet)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As CellSet)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As CellSet)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As CellSet)
        ' CollectionBase throws ArgumentException when the value is not in the list, rather than
        ' ignoring it.
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As CellSet) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As CellSet) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class
