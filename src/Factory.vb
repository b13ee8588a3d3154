''' <summary>
''' Creates the model objects whose constructors are Friend, each with a fresh ID from gManageID.
''' A page outside the assembly builds its PivotTable through these.
''' </summary>
Public NotInheritable Class Factory

    Private Sub New()

    End Sub

    Public Shared Function CreateDimensionTree() As DimensionTree
        Return New DimensionTree(gManageID.NewID)
    End Function

    Public Shared Function CreateDataSet() As DataSet
        Return New DataSet(gManageID.NewID)
    End Function

    Public Shared Function CreateMember() As Member
        Return New Member(gManageID.NewID)
    End Function

    Public Shared Function CreateDimension() As Dimension
        Return New Dimension(gManageID.NewID)
    End Function

    Public Shared Function CreateLevel() As Level
        Return New Level(gManageID.NewID)
    End Function

    Public Shared Function CreateMeasure() As Measure
        Return New Measure(gManageID.NewID)
    End Function

    Public Shared Function CreateCellSet() As CellSet
        Return New CellSet(gManageID.NewID)
    End Function

    Public Shared Function CreateSegment(ByVal BeginValue As Decimal, ByVal BeginValueCompareModel As EnumBeginValueCompareModel, ByVal EndValue As Decimal, ByVal EndValueCompareModel As EnumEndValueCompareModel, ByVal ImageURL As String) As Segment
        Return New Segment(BeginValue, BeginValueCompareModel, EndValue, EndValueCompareModel, ImageURL)
    End Function

End Class
