' A typed list of Dimension objects that can also find a dimension by ID anywhere in the Child
' chains that start from its entries.
Imports Microsoft.VisualBasic

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : DimensionCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Dimension Collection
''' </summary>	
''' <remarks>
''' 维度集合
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class DimensionCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As Dimension
        Get
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Dimension)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As Dimension)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Dimension)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As Dimension)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Dimension) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Dimension) As Integer
        Return Me.List.IndexOf(value)
    End Function

    ''' <summary>
    ''' 获得指定Dimension 实例
    ''' </summary>
    Friend Function GetByDimensionID(ByVal DimensionID As Integer) As Dimension
        ' Walks each entry in list order and then down its Child chain, and returns the first
        ' Dimension whose ID matches. For an entry A whose Child is B, a search for B's ID checks
        ' A, then B, before moving to the next entry. It returns Nothing when no chain holds the
        ' ID, and each chain must end at a Child of Nothing for the loop to stop.
        Dim Dim1 As Dimension, Dim2 As Dimension
        For Each Dim1 In Me.List
            Dim2 = Dim1
            Do While Dim2 IsNot Nothing
                If Dim2.ID = DimensionID Then Return Dim2
                Dim2 = Dim2.Child
            Loop
        Next
        Return Nothing
    End Function

End Class
