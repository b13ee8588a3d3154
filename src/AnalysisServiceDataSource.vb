' Connects a PivotTable to an Analysis Services cube over ADOMD.NET. Open builds and opens an
' AdomdConnection from the inherited ConnectionString, and Close shuts that same object down
' again. Refresh, GetChildren and GetFilterTree each create a fresh helper object, passing the
' pivot table, this source and its Name, so no state carries between calls except this object's
' properties.
Imports Microsoft.AnalysisServices.AdomdClient

<Serializable()> _
Public NotInheritable Class AnalysisServiceDataSource
    Inherits DataSource

    ''' <summary>
    ''' These start as an empty string and two true flags. The helpers can reach them through the Me
    ''' reference they are given.
    ''' </summary>
    Private _SubMDXForWith As String = ""
    Private _CellForeColor As Boolean = True
    Private _CellBackColor As Boolean = True

    Public Property SubMDXForWith() As String
        Get
            Return _SubMDXForWith
        End Get
        Set(ByVal Value As String)
            _SubMDXForWith = Value
        End Set
    End Property

    Public Property CellForeColor() As Boolean
        Get
            Return _CellForeColor
        End Get
        Set(ByVal Value As Boolean)
            _CellForeColor = Value
        End Set
    End Property

    Public Property CellBackColor() As Boolean
        Get
            Return _CellBackColor
        End Get
        Set(ByVal Value As Boolean)
            _CellBackColor = Value
        End Set
    End Property

    Friend Overrides Sub Refresh(ByRef ept As PivotTable)
        With New AnalysisServiceDataSource_Data(ept, Me, Name)
            .Refresh()
        End With
    End Sub

    ''' <summary>
    ''' The connection is returned already open and typed as Object. If the connection string or
    ''' server is bad, conn.Open throws before anything is returned.
    ''' </summary>
    Friend Overrides Function Open() As Object
        Dim conn As New AdomdConnection
        conn.ConnectionString = ConnectionString
        conn.Open()
        Return conn
    End Function

    Friend Overrides Sub Close(ByRef Connection As Object)

        ' A Nothing connection is skipped, so Close can be called even when Open never produced
        ' one.
        If Not (Connection Is Nothing) Then
            ' Late-bound check: only an open connection is closed, and a closed or broken one is
            ' left alone.
            If Connection.State = Data.ConnectionState.Open Then
                Connection.Close()
            End If
        End If

    End Sub

    Friend Overrides Function GetChildren(ByRef mem As Member, ByVal BaseID As Integer, ByRef ept As PivotTable) As MemberCollection
        ' Like Refresh, each call builds a new filter helper and returns its result directly.
        With New AnalysisServiceDataSource_Filter(ept, Me, Name)
            GetChildren = .GetChildren(mem, BaseID)
        End With
    End Function

    Friend Overrides Function GetFilterTree(ByRef objDimension As Dimension, ByRef FilterMembers As MemberCollection, ByRef ept As PivotTable) As MemberCollection
        With New AnalysisServiceDataSource_Filter(ept, Me, Name)
            GetFilterTree = .GetFilterTree(objDimension, FilterMembers)
        End With
    End Function

End Class
