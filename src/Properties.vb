#Region " + Levels + "

    ''' <summary>
    ''' A collection to contain the Level Properties
    ''' </summary>
    <Serializable()> _
    Friend Class LevelPropertyCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal Index As Integer) As LevelProperty
            Get
                ' Reading through List means an index below zero, or at or past Count, raises
                ' ArgumentOutOfRangeException instead of returning Nothing.
                Return CType(Me.List(Index), LevelProperty)
            End Get
            Set(ByVal Value As LevelProperty)
                ' Writing through List rather than InnerList runs the CollectionBase validation
                ' hooks, so storing Nothing raises ArgumentNullException.
                Me.List.Item(Index) = Value
            End Set
        End Property
        Sub Add(ByRef value As LevelProperty)
            ' The value is passed ByRef but never reassigned, so the caller's variable is left as
            ' it was; adding Nothing throws.
            Me.List.Add(value)
        End Sub
        Sub Insert(ByVal Index As Integer, ByRef value As LevelProperty)
            ' An Index equal to Count appends at the end, while a larger one throws.
            Me.List.Insert(Index, value)
        End Sub
        Sub Remove(ByRef value As LevelProperty)
            ' CollectionBase raises ArgumentException when the item is not in the list, rather
            ' than ignoring it.
            Me.List.Remove(value)
        End Sub
        Function Contains(ByRef value As LevelProperty) As Boolean
            ' Matching uses the Equals of LevelProperty, so whether an equal but distinct object
            ' counts as present depends on that type.
            Return Me.List.Contains(value)
        End Function
        Function IndexOf(ByRef value As LevelProperty) As Integer
            Return Me.List.IndexOf(value)
        End Function
    End Class
#End Region

#Region " + Members + "

    ''' <summary>
    ''' Represents the Value of a Level Property 
    ''' </summary>
    <Serializable()> _
    Friend Class MemberProperty
        Private _LevelProperty As LevelProperty
        Private _Value As String
        ''' <summary>
        ''' Gets or sets the related LevelProperty
        ''' </summary>
        ''' <value>A LevelProperty.</value>
        Public Property LevelProperty() As LevelProperty
            Get
                Return _LevelProperty
            End Get
            Set(ByVal Value As LevelProperty)
                _LevelProperty = Value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the Value; e.g. "Logistiek".
        ''' </summary>
        Public Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal Value As String)
                _Value = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A collection to contain the MemberProperties for a Member in the Member collection.
    ''' </summary>
    <Serializable()> _
    Friend Class MemberPropertyCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal Index As Integer) As MemberProperty
            Get
                ' Uses the same index rules as LevelPropertyCollection: an index out of range
                ' throws rather than yielding Nothing.
                Return CType(Me.List(Index), MemberProperty)
            End Get
            Set(ByVal Value As MemberProperty)
                Me.List.Item(Index) = Value
            End Set
        End Property
        Sub Add(ByRef value As MemberProperty)
            Me.List.Add(value)
        End Sub
        Sub Insert(ByVal Index As Integer, ByRef value As MemberProperty)
            Me.List.Insert(Index, value)
        End Sub
        Sub Remove(ByRef value As MemberProperty)
            Me.List.Remove(value)
        End Sub
        Function Contains(ByRef value As MemberProperty) As Boolean
            ' MemberProperty does not override Equals, so this finds only the same instance, not
            ' another object with the same LevelProperty and Value.
            Return Me.List.Contains(value)
        End Function
        Function IndexOf(ByRef value As MemberProperty) As Integer
            ' Matches by reference as Contains does, and returns -1 when the instance is not in
            ' the list.
            Return Me.List.IndexOf(value)
        End Function
    End Class
#End Region
