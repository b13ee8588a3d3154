' STAND-IN for ADOMD.NET's named metadata collections: an item by index or by name.

Public Class NamedCollection(Of T)
    Implements IEnumerable

    Private ReadOnly _Items As New List(Of T)
    Private ReadOnly _NameOf As Func(Of T, String)

    Friend Sub New(ByVal getName As Func(Of T, String))
        _NameOf = getName
    End Sub

    Friend Sub Add(ByVal item As T)
        _Items.Add(item)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As T
        Get
            Return _Items(index)
        End Get
    End Property

    ''' <summary>Throws, as ADOMD does, when no item has that name.</summary>
    Default Public ReadOnly Property Item(ByVal name As String) As T
        Get
            For Each i As T In _Items
                If String.Equals(_NameOf(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New ArgumentException("No item named " & name)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Items.GetEnumerator()
    End Function
End Class

Public Class CubeCollection
    Inherits NamedCollection(Of CubeDef)
    ''' <summary>
    ''' Holds only the one cube read from the file, whereas ADOMD.NET lists every cube of the
    ''' database that the connection opens.
    ''' </summary>
    Friend Sub New(ByVal cube As CubeDef)
        MyBase.New(Function(c) c.Name)
        Add(cube)
    End Sub
End Class

Public Class DimensionCollection
    Inherits NamedCollection(Of Dimension)
    Friend Sub New()
        MyBase.New(Function(d) d.Name)
    End Sub
End Class

Public Class HierarchyCollection
    Inherits NamedCollection(Of Hierarchy)
    Friend Sub New()
        MyBase.New(Function(h) h.Name)
    End Sub
End Class

Public Class LevelCollection
    Inherits NamedCollection(Of Level)
    Friend Sub New()
        MyBase.New(Function(l) l.Name)
    End Sub
End Class
