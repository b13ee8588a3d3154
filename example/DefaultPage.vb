Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports SysaLio.Pivot

''' <summary>
''' The example page (Default.aspx in web.config): one ePivotTableControl directly inside a server
''' form, over the stand-in's Sales cube. It builds its controls in code, so it needs no .aspx
''' file and no compiler at run time. The control's filter handlers use Page.Session, hence
''' IRequiresSessionState.
''' </summary>
Public Class DefaultPage
    Inherits Page
    Implements IRequiresSessionState

    ''' <summary>
    ''' The cube file, copied into the site by example/run.
    ''' </summary>
    Private Const CubeFile As String = "~/App_Data/Sales.cube.xml"

    Private Const Styles As String = _
        "body{font-family:sans-serif;font-size:13px}" & _
        "table.pivot td{vertical-align:top}" & _
        ".filterRegion td{padding:4px 8px 4px 0}" & _
        ".dataPan{overflow:auto;max-height:480px;max-width:960px;border:1px solid #999}" & _
        ".dataRegion td{border:1px solid #ccc;padding:2px 6px;white-space:nowrap}" & _
        ".rowDim,.colDim,.measure,.topLeft{background:#e8eef6}" & _
        ".subTotal{background:#f3f3f3}" & _
        ".total{background:#dde3ea;font-weight:bold}" & _
        ".dataRow{text-align:right}" & _
        ".title{background:#c9d5e6;font-weight:bold}" & _
        ".treePan{overflow:auto;height:300px;width:320px;border:1px solid #999}" & _
        "a img,input[type=image]{border:0;vertical-align:middle;margin-right:3px}"

    Private mPivot As ePivotTableControl

    ''' <summary>
    ''' Builds the page's control tree, as the code generated from an .aspx would.
    ''' </summary>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()

        Dim head As New HtmlHead
        Dim title As New HtmlTitle
        title.Text = "SysaLio Pivot example"
        head.Controls.Add(title)
        head.Controls.Add(New LiteralControl("<style>" & Styles & "</style>"))

        ' The control's scroll script names its parent by ID, so the form gets one.
        Dim form As New HtmlForm
        form.ID = "PivotForm"
        mPivot = New ePivotTableControl
        mPivot.ID = "Pivot"
        SetCssClasses(mPivot)
        form.Controls.Add(mPivot)

        Me.Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbLf & "<html>" & vbLf))
        Me.Controls.Add(head)
        Me.Controls.Add(New LiteralControl(vbLf & "<body>" & vbLf))
        Me.Controls.Add(form)
        Me.Controls.Add(New LiteralControl(vbLf & "</body>" & vbLf & "</html>" & vbLf))
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' On postbacks the control brings its PivotTable back from control state.
        If Not Me.IsPostBack Then
            mPivot.PivotTable = CreatePivotTable(Server.MapPath(CubeFile))
        End If
    End Sub

    ''' <summary>
    ''' Product (two levels) on rows, Time (two levels) on columns, Channel as a filter, both
    ''' measures on columns.
    ''' </summary>
    Private Shared Function CreatePivotTable(ByVal cubePath As String) As PivotTable
        Dim pt As New PivotTable
        Dim ds As New AnalysisServiceDataSource
        ds.Name = "Sales"
        ds.ConnectionString = "Data Source=" & cubePath
        pt.DataSource = ds

        pt.RowDimensionTree.Dimensions.Add(CreateDimension("Product", "All Products", "Category", "Subcategory"))
        pt.ColDimensionTree.Dimensions.Add(CreateDimension("Time", "All Periods", "Year", "Quarter"))
        pt.FilterDimensions.Add(CreateDimension("Channel", "All Channels", "Channel"))

        ' One cell set per row x column dimension pair; here one pair.
        For i As Integer = 1 To pt.RowDimensionTree.Dimensions.Count * pt.ColDimensionTree.Dimensions.Count
            Dim cs As CellSet = Factory.CreateCellSet()
            cs.Measures.Add(CreateMeasure("Sales Amount"))
            cs.Measures.Add(CreateMeasure("Quantity"))
            pt.DataSet.CellSets.Add(cs)
        Next
        pt.MeasuresPosition = EnumMeasuresPosition.emCol
        Return pt
    End Function

    ''' <summary>
    ''' A dimension of the cube whose hierarchy has the dimension's name, with its All member and
    ''' its levels.
    ''' </summary>
    Private Shared Function CreateDimension(ByVal name As String, ByVal allCaption As String, ByVal ParamArray levels() As String) As Dimension
        Dim d As Dimension = Factory.CreateDimension()
        d.Name = name
        d.Hierarchy = name
        d.Caption = name
        d.AllMember.UniqueName = "[" & name & "].[" & name & "].[All]"
        d.AllMember.Caption = allCaption
        For Each levelName As String In levels
            Dim l As Level = Factory.CreateLevel()
            l.Name = levelName
            l.Caption = levelName
            d.Levels.Add(l)
        Next
        Return d
    End Function

    Private Shared Function CreateMeasure(ByVal name As String) As Measure
        Dim m As Measure = Factory.CreateMeasure()
        m.Name = name
        m.Caption = name
        Return m
    End Function

    Private Shared Sub SetCssClasses(ByVal p As ePivotTableControl)
        p.CssClass = "pivot"
        p.FilterRegionCssClass = "filterRegion"
        p.DataRegionPanCssClass = "dataPan"
        p.DataRegionCssClass = "dataRegion"
        p.DataRegionTopLeftCssClass = "topLeft"
        p.RowDimensionCssClasss = "rowDim"
        p.ColDimensionCssClasss = "colDim"
        p.MeasureCssClass = "measure"
        p.DataRowCssClass = "dataRow"
        p.DataRowSubTotalCssClass = "dataRow subTotal"
        p.DataRowTotalCssClass = "dataRow total"
        p.RowDimensionSubTotalCssClass = "subTotal"
        p.ColDimensionSubTotalCssClass = "subTotal"
        p.RowDimensionTotalCssClass = "total"
        p.ColDimensionTotalCssClass = "total"
        p.RowDimensionTitleCssClass = "title"
        p.FirstRowDimensionTitleCssClass = "title"
        p.ColDimensionTitleCssClass = "title"
        p.FilterTreeTitleCssClass = "title"
        p.FilterTreePanCssClass = "treePan"
    End Sub

End Class
