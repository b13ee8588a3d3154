' STAND-IN: a small working replacement for Microsoft's ADOMD.NET client and the Analysis
' Services server behind it, written from the calls that src/ makes. It reads its cube from the
' file named by "Data Source" in the connection string (see Sales.cube.xml).

''' <summary>
''' Opens the cube file named by the connection string.
''' </summary>
Public Class AdomdConnection

    Public Property ConnectionString As String

    Private _State As Data.ConnectionState
    Public ReadOnly Property State As Data.ConnectionState
        Get
            Return _State
        End Get
    End Property

    Private _Cubes As CubeCollection
    Public ReadOnly Property Cubes As CubeCollection
        Get
            Return _Cubes
        End Get
    End Property

    Public Sub Open()
        _Cubes = New CubeCollection(CubeDef.Load(DataSource()))
        _State = Data.ConnectionState.Open
    End Sub

    Public Sub Close()
        _State = Data.ConnectionState.Closed
        SubCubes.Clear()
    End Sub

    ''' <summary>
    ''' The subcubes made by Create SubCube on this connection, by cube name; Drop SubCube or Close
    ''' ends them.
    ''' </summary>
    Friend ReadOnly SubCubes As New Dictionary(Of String, SubCube)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The value of "Data Source=..." in the connection string; a relative path is taken from the
    ''' current folder.
    ''' </summary>
    Private Function DataSource() As String
        For Each part As String In ConnectionString.Split(";"c)
            Dim pair() As String = part.Split(New Char() {"="c}, 2)
            If pair.Length = 2 AndAlso String.Equals(pair(0).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then
                Return IO.Path.GetFullPath(pair(1).Trim())
            End If
        Next
        Throw New ArgumentException("The connection string names no Data Source.")
    End Function

End Class
