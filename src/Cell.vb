' Holds one value of the data set with its formatted text, its Measure, its row Member and a
' display style, plus a typed list of such cells. Binary serialization skips the TableItemStyle
' and carries only two of its colours. SaveStyleColors copies them into _StyleColors just before a
' cell is written. LoadStyleColors builds a new style from them once the cell has been read. Any
' other style setting, such as font or border, is lost in a round trip.
Imports System.Runtime.Serialization
Imports System.Web.UI.WebControls


''' <summary>
''' 数据集单元
''' </summary>
<Serializable()> _
Friend NotInheritable Class Cell
    Private _Value As Object
    Public Property Value() As Object
        Get
            Return Me._Value
        End Get
        Set(ByVal Value As Object)
            Me._Value = Value
        End Set
    End Property

    ''' <summary>
    ''' 单元的值
    ''' </summary>	
    Private _FormattedValue As String
    Public Property FormattedValue() As String
        Get
            Return Me._FormattedValue
        End Get
        Set(ByVal Value As String)
            Me._FormattedValue = Value
        End Set
    End Property

    ''' <summary>
    ''' 单元的度量
    ''' </summary>	
    Private _Measure As Measure
    Public Property Measure() As Measure
        Get
            Return Me._Measure
        End Get
        Set(ByVal Value As Measure)
            Me._Measure = Value
        End Set
    End Property

    ''' <summary>
    ''' 所在的行成员
    ''' </summary>	
    Private _RowMember As Member
    Public Property RowMember() As Member
        Get
            Return Me._RowMember
        End Get
        Set(ByVal Value As Member)
            Me._RowMember = Value
        End Set
    End Property

    ''' <summary>
    ''' 样式
    ''' TableItemStyle is not serializable, so the colours that the data source sets travel in
    ''' _StyleColors.
    ''' </summary>	
    <NonSerialized()> _
    Private _Style As New TableItemStyle
    ''' <summary>
    ''' Holds ForeColor at index 0 and BackColor at index 1; only SaveStyleColors fills it, so it
    ''' means something only during and after serialization.
    ''' </summary>
    Private _StyleColors() As System.Drawing.Color

    <OnSerializing()> _
    Private Sub SaveStyleColors(ByVal context As StreamingContext)
        ' Style must not be Nothing when the cell is serialized, because both colours are read
        ' from it here.
        _StyleColors = New System.Drawing.Color() {_Style.ForeColor, _Style.BackColor}
    End Sub

    <OnDeserialized()> _
    Private Sub LoadStyleColors(ByVal context As StreamingContext)
        ' A deserialized object does not run its field initializers, so without this line _Style
        ' would stay Nothing after reading.
        _Style = New TableItemStyle
        _Style.ForeColor = _StyleColors(0)
        _Style.BackColor = _StyleColors(1)
    End Sub

    Public Property Style() As TableItemStyle
        Get
            Return Me._Style
        End Get
        Set(ByVal Value As TableItemStyle)
            Me._Style = Value
        End Set
    End Property

End Class

''' <summary>
''' 单元集合
''' </summary>
<Serializable()> _
Friend NotInheritable Class CellCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As Cell
        Get
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Cell)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As Cell)
        ' CollectionBase checks each value through OnValidate, which by default rejects Nothing
        ' with an ArgumentNullException; duplicates are accepted.
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Cell)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As Cell)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Cell) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Cell) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class
