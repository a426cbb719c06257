' Exposes an Excel chart through the IChart interface by forwarding every call, property read and
' property write to the COM chart object held by the ExcelObject base. It uses late binding, which
' the Option Strict Off on this line allows. Members that return chart parts (axes, chart groups,
' title, legend, series, shapes, plot area and parent) hand the raw COM result to the inherited
' GetChildObject, together with the wrapper type to build. Some optional arguments, such as the
' axis group, the series index and the plot orientation, go through MissingHelper.Resolve before
' reaching COM, while other members pass their values straight through.
Option Strict Off
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel


Public Class Chart
    Inherits ExcelObject
    Implements IChart

    ''' <summary>
    ''' Only hands the COM chart and its parent wrapper to the base constructor; no argument is
    ''' checked here.
    ''' </summary>
    Public Sub New(COMChart As Object, parent As ExcelObject)
        MyBase.New(COMChart, parent)
    End Sub

    Public Sub Activate() Implements IChart.Activate
        Me.COMObject.Activate()
    End Sub

    Public Function Axes(Optional Type As xlAxisType = xlAxisType.xlCategory,
                                 Optional AxisGroup As xlAxisGroup = xlAxisGroup.xlPrimary) As IAxis Implements IChart.Axes
        Return GetChildObject(Of Axis)(Me.COMObject.Axes(Type, AxisGroup))
    End Function

    Public Function ChartGroups() As IChartGroups Implements IChart.ChartGroups
        Return GetChildObject(Of ChartGroups)(Me.COMObject.ChartGroups())
    End Function

    Public ReadOnly Property ChartTitle As IChartTitle Implements IChart.ChartTitle
        Get
            Return GetChildObject(Of ChartTitle)(Me.COMObject.ChartTitle())
        End Get
    End Property

    Public Property ChartType As xlChartType Implements IChart.ChartType
        Get
            ' The late-bound result arrives as Object, so CType converts it to the enum before it
            ' is returned.
            Return CType(Me.COMObject.ChartType, xlChartType)
        End Get
        Set(value As xlChartType)
            Me.COMObject.ChartType = value
        End Set
    End Property


    ''' <summary>
    ''' HasAxis is an indexed property, so the getter and the setter both pass the axis type and the
    ''' resolved axis group as indexes to the COM HasAxis.
    ''' </summary>
    Public Property HasAxis(Index1 As xlAxisType,
        Optional Index2 As xlAxisGroup = xlAxisGroup.xlPrimary) As Boolean Implements IChart.HasAxis
        Get
            Return CBool(Me.COMObject.HasAxis(Index1, MissingHelper.Resolve(Index2)))
        End Get
        Set(value As Boolean)
            ' With Option Strict Off, this assignment becomes a late-bound write to the indexed
            ' COM property.
            Me.COMObject.HasAxis(Index1, MissingHelper.Resolve(Index2)) = value
        End Set
    End Property

    Public Property HasLegend As Boolean Implements IChart.HasLegend
        Get
            Return CBool(Me.COMObject.HasLegend)
        End Get
        Set(value As Boolean)
            Me.COMObject.HasLegend = value
        End Set
    End Property

    Public Property HasTitle As Boolean Implements IChart.HasTitle
        Get
            Return CBool(Me.COMObject.HasTitle)
        End Get
        Set(value As Boolean)
            Me.COMObject.HasTitle = value
        End Set
    End Property

    Public ReadOnly Property Legend As ILegend Implements IChart.Legend
        Get
            Return GetChildObject(Of Legend)(Me.COMObject.Legend)
        End Get
    End Property


    Public Property Name As String Implements IChart.Name
        Get
            Return CStr(Me.COMObject.Name)
        End Get
        Set(value As String)
            Me.COMObject.Name = value
        End Set
    End Property

    ''' <summary>
    ''' The COM parent is wrapped as a ChartObject to match the IChartObject return type.
    ''' </summary>
    Public ReadOnly Property Parent As IChartObject Implements IChart.Parent
        Get
            Return GetChildObject(Of ChartObject)(Me.COMObject.Parent)
        End Get
    End Property

    ''' <summary>
    ''' The index defaults to Nothing and goes through MissingHelper.Resolve before the COM call;
    ''' whatever COM returns is wrapped as a SeriesCollection.
    ''' </summary>
    Public Function SeriesCollection(Optional index As Object = Nothing) As ISeriesCollection Implements IChart.SeriesCollection
        Return GetChildObject(Of SeriesCollection)(Me.COMObject.SeriesCollection(MissingHelper.Resolve(index)))
    End Function

    Public Sub ApplyDataLabels(Optional Type As xlDataLabelsType = xlDataLabelsType.xlDataLabelsShowValue,
                      Optional LegendKey As Object = False,
                      Optional AutoText As Object = False,
                      Optional HasLeaderLines As Object = False,
                      Optional ShowSeriesName As Object = False,
                      Optional ShowCategoryName As Object = False,
                      Optional ShowValue As Object = True,
                      Optional ShowPercentage As Object = False,
                      Optional ShowBubbleSize As Object = False,
                      Optional Separator As Object = False) Implements IChart.ApplyDataLabels
        ' All ten arguments are forwarded in this order without resolving, so the declared
        ' defaults (value shown, the rest False) are sent explicitly on every call.
        Me.COMObject.ApplyDataLabels(Type, LegendKey, AutoText, HasLeaderLines, ShowSeriesName, ShowCategoryName, ShowValue, ShowPercentage, ShowBubbleSize, Separator)
    End Sub

    Public Sub SetElement(Element As MsoChartElementType) Implements IChart.SetElement
        Me.COMObject.SetElement(Element)
    End Sub

    Public ReadOnly Property Shapes As IShapes Implements IChart.Shapes
        Get
            Return GetChildObject(Of Shapes)(Me.COMObject.Shapes())
        End Get
    End Property

    Public ReadOnly Property PlotArea As IPlotArea Implements IChart.PlotArea
        Get
            Return GetChildObject(Of PlotArea)(Me.COMObject.PlotArea())
        End Get
    End Property

    ''' <summary>
    ''' The brackets are needed because Select is a Visual Basic keyword.
    ''' </summary>
    Public Sub [Select]() Implements IChart.[Select]
        Me.COMObject.Select()
    End Sub

    Public Sub SetSourceData(Source As IRange, Optional PlotBy As xlRowCol = xlRowCol.xlColumns) Implements IChart.SetSourceData
        ' Source is unwrapped to its NativeObject because the COM method receives the underlying
        ' range, not the IRange wrapper; a Nothing Source throws on this dereference.
        Me.COMObject.SetSourceData(Source.NativeObject, MissingHelper.Resolve(PlotBy))
    End Sub

End Class
