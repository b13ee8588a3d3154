' STAND-IN for ADOMD.NET's command and cell set, written from the calls that src/ makes. The
' statements are run by MdxEngine (Mdx.vb) over the cube file.

''' <summary>
''' One MDX statement on an open connection: ExecuteNonQuery runs Create SubCube and Drop SubCube,
''' ExecuteCellSet runs a Select.
''' </summary>
Public Class AdomdCommand
    Private ReadOnly _Text As String
    Private ReadOnly _Connection As AdomdConnection

    Public Sub New(ByVal commandText As String, ByVal connection As AdomdConnection)
        _Text = commandText
        _Connection = connection
    End Sub

    Public Function ExecuteNonQuery() As Integer
        MdxEngine.ExecuteNonQuery(_Connection, _Text)
        Return 1
    End Function

    Public Function ExecuteCellSet() As CellSet
        Return MdxEngine.ExecuteCellSet(_Connection, _Text)
    End Function
End Class

''' <summary>
''' A Select's result. Axes(0) is the columns, Axes(1) the rows, Axes(2) the pages, whatever their
''' order in the statement; a cell is found by its column, row and page position, or by its column
''' and row when the statement has no pages axis.
''' </summary>
Public Class CellSet
    Public ReadOnly Property Axes As New List(Of Axis)
    Private ReadOnly _Cells(,,) As Cell

    Friend Sub New(ByVal axes As List(Of Axis), ByVal cells(,,) As Cell)
        Me.Axes.AddRange(axes)
        _Cells = cells
    End Sub

    Default Public ReadOnly Property Item(ByVal column As Integer, ByVal row As Integer, ByVal page As Integer) As Cell
        Get
            Return _Cells(column, row, page)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal column As Integer, ByVal row As Integer) As Cell
        Get
            Return _Cells(column, row, 0)
        End Get
    End Property
End Class

Public Class Axis
    Public ReadOnly Property Positions As New List(Of Position)
    Public ReadOnly Property [Set] As [Set]

    Friend Sub New(ByVal hierarchies As List(Of Hierarchy))
        Me.[Set] = New [Set](hierarchies)
    End Sub
End Class

''' <summary>The axis's set: Hierarchies holds one hierarchy per member of each tuple.</summary>
Public Class [Set]
    Public ReadOnly Property Hierarchies As New List(Of Hierarchy)

    Friend Sub New(ByVal hierarchies As List(Of Hierarchy))
        Me.Hierarchies.AddRange(hierarchies)
    End Sub
End Class

''' <summary>One tuple of an axis: a member per hierarchy, in the order of Set.Hierarchies.</summary>
Public Class Position
    Public ReadOnly Property Members As New List(Of Member)
End Class

''' <summary>
''' Value is Nothing when no fact falls in the cell, and FormattedValue is then "". CellProperties
''' holds the properties that the statement's CELL PROPERTIES clause asks for.
''' </summary>
Public Class Cell
    Public ReadOnly Property Value As Object
    Public ReadOnly Property FormattedValue As String
    Public ReadOnly Property CellProperties As New Dictionary(Of String, CellProperty)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal value As Object, ByVal formattedValue As String)
        Me.Value = value
        Me.FormattedValue = formattedValue
    End Sub
End Class

Public Class CellProperty
    Public ReadOnly Property Value As Object

    Friend Sub New(ByVal value As Object)
        Me.Value = value
    End Sub
End Class

''' <summary>
''' An axis member: a copy of the cube's member that also knows whether its parent is the parent
''' of the member at the same place in the previous position.
''' </summary>
Friend NotInheritable Class AxisMember
    Inherits Member

    Private ReadOnly _ParentSameAsPrevious As Boolean

    Friend Sub New(ByVal source As Member, ByVal parentSameAsPrevious As Boolean)
        MyBase.New(source)
        _ParentSameAsPrevious = parentSameAsPrevious
    End Sub

    Public Overrides ReadOnly Property ParentSameAsPrevious As Boolean
        Get
            Return _ParentSameAsPrevious
        End Get
    End Property
End Class
