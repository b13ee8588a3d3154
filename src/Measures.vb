' Defines a measure, identified by a text ID built from an integer, with a name, a caption and a
' list of display models, together with a typed list of measures. The display model list accepts
' any MeasureDisplayModel subclass and keeps the models in the order they are added. A cell set
' holds its measures in a MeasureCollection, and each cell points to one Measure.
Imports Microsoft.VisualBasic

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : Measure
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 度量
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class Measure

    ''' <summary>
    ''' 度量的标识(不可相同,不可为空,唯一)
    ''' </summary>	
    Private _ID As String
    ''' <summary>
    ''' Stored as text although the constructor takes an integer; for New Measure(12) it reads "12".
    ''' </summary>
    Friend ReadOnly Property ID() As String
        Get
            Return Me._ID
        End Get
    End Property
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
    ''' 度量的标题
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
    ''' 度量展现方式
    ''' </summary>
    ''' <remarks>
    ''' 可以有多个展现方式：Value、Image
    ''' </remarks>
    Private _DisplayModels As New MeasuresDisplayModelCollection
    ''' <summary>
    ''' A read-only reference: models are added to this collection in place, and the same collection
    ''' lasts for the life of the measure.
    ''' </summary>
    Public ReadOnly Property DisplayModels() As MeasuresDisplayModelCollection
        Get
            Return _DisplayModels
        End Get
    End Property


    Friend Sub New(ByVal ID As Integer)
        ' CStr turns the integer into its decimal digits, so two measures built from the same
        ' integer share an ID.
        _ID = CStr(ID)
    End Sub

    ''' <summary>
    ''' Private, so code outside the class must give an integer ID.
    ''' </summary>
    Private Sub New()

    End Sub

End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MeasureCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Measure Collection
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class MeasureCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As Measure
        Get
            ' Items come back as Object and are converted to Measure on read; an index outside 0
            ' to Count - 1 throws ArgumentOutOfRangeException.
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Measure)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As Measure)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Measure)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As Measure)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Measure) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Measure) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class
