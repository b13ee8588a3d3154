' Describes how a measure's values can be shown. A measure keeps a list of MeasureDisplayModel
' objects: either a plain value model with no settings or an image model. The image model keeps an
' ordered list of Segment ranges, each with an image URL, plus a default URL. GetImageURL converts
' a cell value to Decimal and tests it against every segment through Segment.IsInclude. A Segment
' is built only through its Friend constructor and is read-only afterwards.
Imports Microsoft.VisualBasic

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MeasuresDisplayModelCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Collection
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class MeasuresDisplayModelCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As MeasureDisplayModel
        Get
            ' Items come back as Object and are converted to MeasureDisplayModel on read, so
            ' either subclass can be stored in one list.
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As MeasureDisplayModel)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As MeasureDisplayModel)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As MeasureDisplayModel)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As MeasureDisplayModel)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As MeasureDisplayModel) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As MeasureDisplayModel) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MeasureDisplayModel
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 展示方式
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public MustInherit Class MeasureDisplayModel

End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MeasureDisplayModel_Value
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 展示方式
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class MeasureDisplayModel_Value
    Inherits MeasureDisplayModel


End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : MeasureDisplayModel_Image
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Image展示方式
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class MeasureDisplayModel_Image
    Inherits MeasureDisplayModel

    ''' <summary>
    ''' Order matters: GetImageURL lets a later matching segment override an earlier one.
    ''' </summary>
    Private _Segments As New SegmentCollection
    Public ReadOnly Property Segments() As SegmentCollection
        Get
            Return _Segments
        End Get
    End Property

    ''' <summary>
    ''' 默认图片
    ''' </summary>	
    Private _DefaultImageURL As String
    ''' <summary>
    ''' Returned by GetImageURL when no segment matches or when the value cannot be converted to
    ''' Decimal.
    ''' </summary>
    Public Property DefaultImageURL() As String
        Get
            Return _DefaultImageURL
        End Get
        Set(ByVal Value As String)
            _DefaultImageURL = Value
        End Set
    End Property

    ''' <summary>
    ''' 获取图片
    ''' </summary>
    Friend Function GetImageURL(ByVal Value As Object) As String
        ' The result starts as the default, so an empty segment list, or a conversion that fails
        ' on the first segment, still gives the default URL.
        GetImageURL = _DefaultImageURL
        Dim Segment As Segment
        Try
            ' Every segment is tested with no early exit, so the last matching segment wins. With
            ' segments [0, 10) to A and [5, 20] to B, the value 7 matches both and returns B,
            ' while 25 matches neither and returns the default.
            For Each Segment In Segments
                ' CType of a value such as DBNull or non-numeric text throws InvalidCastException,
                ' which the empty Catch absorbs. The conversion fails inside the first test, so
                ' the result is then still the default.
                If Segment.IsInclude(CType(Value, Decimal)) Then
                    GetImageURL = Segment.ImageURL
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

End Class

''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : Segment
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 段
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class Segment


    ''' <summary>
    ''' 开始值
    ''' </summary>
    Private _BeginValue As Decimal
    ''' <summary>
    ''' The lower bound of the range; BeginValueCompareModel decides whether the bound itself is
    ''' included.
    ''' </summary>
    Public ReadOnly Property BeginValue() As Decimal
        Get
            Return _BeginValue
        End Get
    End Property

    ''' <summary>
    ''' 大于，大于或等于
    ''' </summary>
    Private _BeginValueCompareModel As EnumBeginValueCompareModel = EnumBeginValueCompareModel.emBiggishAndEqual
    Public ReadOnly Property BeginValueCompareModel() As EnumBeginValueCompareModel
        Get
            Return _BeginValueCompareModel
        End Get
    End Property


    ''' <summary>
    ''' 结束值
    ''' </summary>
    Private _EndValue As Decimal
    Public ReadOnly Property EndValue() As Decimal
        Get
            Return _EndValue
        End Get
    End Property

    ''' <summary>
    ''' 小于，小于或等于
    ''' </summary>
    Private _EndValueCompareModel As EnumEndValueCompareModel = EnumEndValueCompareModel.emLesser
    Public ReadOnly Property EndValueCompareModel() As EnumEndValueCompareModel
        Get
            Return _EndValueCompareModel
        End Get
    End Property


    ''' <summary>
    ''' 图片URL
    ''' .../xx.gif
    ''' </summary>
    Private _ImageURL As String
    Public ReadOnly Property ImageURL() As String
        Get
            Return _ImageURL
        End Get
    End Property

    ''' <summary>
    ''' Private, so a Segment can only be created with all five values through the Friend
    ''' constructor.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Stores the five values as given and replaces both compare models set by the field
    ''' initializers. No check keeps BeginValue below EndValue, and when BeginValue is greater than
    ''' EndValue no value can pass both tests in IsInclude.
    ''' </summary>
    Friend Sub New(ByVal BeginValue As Decimal, ByVal BeginValueCompareModel As EnumBeginValueCompareModel, ByVal EndValue As Decimal, ByVal EndValueCompareModel As EnumEndValueCompareModel, ByVal ImageURL As String)
        _BeginValue = BeginValue
        _BeginValueCompareModel = BeginValueCompareModel
        _EndValue = EndValue
        _EndValueCompareModel = EndValueCompareModel
        _ImageURL = ImageURL
    End Sub

    ''' <summary>
    ''' 是否属于本段区域
    ''' </summary>
    Friend Function IsInclude(ByVal Value As Decimal) As Boolean
        ' Each side starts False, so a compare model other than the two handled cases leaves that
        ' side unmet and the segment matches nothing.
        Dim BeginOK As Boolean = False
        Dim EndOK As Boolean = False
        Select Case _BeginValueCompareModel
            Case EnumBeginValueCompareModel.emBiggish
                If Value > _BeginValue Then BeginOK = True
            Case EnumBeginValueCompareModel.emBiggishAndEqual
                If Value >= _BeginValue Then BeginOK = True
        End Select

        ' With the default models, BeginValue 0 and EndValue 10: 0 passes (>=), 9.99 passes, and
        ' 10 fails (<), which gives the half-open range from 0 up to but not including 10.
        Select Case _EndValueCompareModel
            Case EnumEndValueCompareModel.emLesser
                If Value < _EndValue Then EndOK = True
            Case EnumEndValueCompareModel.emLesserAndEqual
                If Value <= _EndValue Then EndOK = True
        End Select
        ' Both bounds must hold; And on two Booleans gives True only when both flags are True.
        Return BeginOK And EndOK
    End Function
End Class


''' -----------------------------------------------------------------------------
''' Project	 : PivotModel
''' Class	 : SegmentCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Segment集合
''' </summary>	
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class SegmentCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal Index As Integer) As Segment
        Get
            Return Me.List.Item(Index)
        End Get
        Set(ByVal Value As Segment)
            Me.List(Index) = Value
        End Set
    End Property

    Public Sub Add(ByRef value As Segment)
        Me.List.Add(value)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByRef value As Segment)
        Me.List.Insert(Index, value)
    End Sub

    Public Sub Remove(ByRef value As Segment)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByRef value As Segment) As Boolean
        Return Me.List.Contains(value)
    End Function

    Public Function IndexOf(ByRef value As Segment) As Integer
        Return Me.List.IndexOf(value)
    End Function

End Class
