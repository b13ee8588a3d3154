''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : DataSet
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Represents multi DimensionTree.
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class DataSet

    Private _ID As Integer
    ''' <summary>
    ''' only内部使用
    ''' </summary>
    Friend ReadOnly Property ID() As Integer
        Get
            Return Me._ID
        End Get
    End Property

    Private _CellSets As New CellSetCollection
    Public ReadOnly Property CellSets() As CellSetCollection
        Get
            ' Returned by reference, so callers add cell sets directly to this collection.
            Return Me._CellSets
        End Get
    End Property

    Friend Sub New(ByVal ID As Integer)
        Me._ID = ID
    End Sub

    ''' <summary>
    ''' Private, so outside code must give an ID through the Friend constructor.
    ''' </summary>
    Private Sub New()

    End Sub

End Class
