' STAND-IN for ADOMD.NET's command and cell set, written from the calls that src/ makes.

Public Class AdomdCommand
    Private ReadOnly _Text As String
    Private ReadOnly _Connection As AdomdConnection

    Public Sub New(ByVal commandText As String, ByVal connection As AdomdConnection)
        _Text = commandText
        _Connection = connection
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Throw New NotImplementedException("MDX execution is not written yet")
    End Function

    Public Function ExecuteCellSet() As CellSet
        Throw New NotImplementedException("MDX execution is not written yet")
    End Function
End Class

Public Class CellSet
    Public ReadOnly Property Axes As New List(Of Axis)
    Default Public ReadOnly Property Item(ByVal column As Integer, ByVal row As Integer, ByVal page As Integer) As Cell
        Get
            Return Nothing
        End Get
    End Property
End Class

Public Class Axis
    Public ReadOnly Property Positions As New List(Of Position)
    Public ReadOnly Property [Set] As [Set]
End Class

Public Class [Set]
    Public ReadOnly Property Hierarchies As New List(Of Hierarchy)
End Class

Public Class Position
    Public ReadOnly Property Members As New List(Of Member)
End Class

Public Class Cell
    Public ReadOnly Property Value As Object
    Public ReadOnly Property FormattedValue As String
    Public ReadOnly Property CellProperties As New Dictionary(Of String, CellProperty)
End Class

Public Class CellProperty
    Public ReadOnly Property Value As Object
End Class
