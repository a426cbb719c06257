' Declares three chart wrappers: IChartObject is the embedded container on a sheet, IChartObjects
' is the sheet's collection of containers, and IChart is the chart inside a container. Navigation
' runs from the collection to a container through Item or Add, then to the chart through Chart,
' and back up through IChart.Parent, which is typed IChartObject. Chart element types come from
' the Office core library, which is imported unconditionally, while the Excel interop import
' depends on NET_5.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If
Imports Microsoft.Office.Core

Public Interface IChartObject
    Inherits IExcelObject


    ReadOnly Property BottomRightCell() As IRange
    ReadOnly Property Chart() As IChart

    Sub Cut()

    Sub Delete()

    Property Height() As Double


    Property Left() As Double

    Property Name() As String


    ReadOnly Property Parent() As Object
    Property Placement() As xlPlacement
    Sub [Select]()
    Property Top() As Double


    ReadOnly Property TopLeftCell() As IRange
    Property Width() As Double


End Interface

Public Interface IChartObjects
    Inherits IExcelObject, IEnumerable(Of IChartObject)

    ''' <summary>
    ''' Add takes position and size as Object, while the resulting IChartObject reports them as
    ''' Double.
    ''' </summary>
    Function Add(ByVal left As Object, ByVal top As Object, ByVal width As Object, ByVal height As Object) As IChartObject

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IChartObject


End Interface

Public Interface IChart
    Inherits IExcelObject

    Property ChartType() As xlChartType

    ReadOnly Property ChartTitle() As IChartTitle

    ''' <summary>
    ''' HasAxis is the default property and takes parameters, so chart(xlAxisType.xlValue) reads the
    ''' flag for the value axis in the primary group, because Index2 defaults to xlPrimary.
    ''' </summary>
    Default Property HasAxis(ByVal Index1 As xlAxisType, Optional ByVal Index2 As xlAxisGroup = xlAxisGroup.xlPrimary) As Boolean


    Property HasLegend() As Boolean

    Property HasTitle() As Boolean

    ReadOnly Property Legend() As ILegend

    Property Name() As String

    ReadOnly Property Parent() As IChartObject
    ReadOnly Property PlotArea() As IPlotArea
    ReadOnly Property Shapes() As IShapes
    Sub Activate()
    Sub ApplyDataLabels(Optional ByVal Type As xlDataLabelsType = xlDataLabelsType.xlDataLabelsShowValue, Optional ByVal LegendKey As Object = False, Optional ByVal AutoText As Object = False, Optional ByVal HasLeaderLines As Object = False, Optional ByVal ShowSeriesName As Object = False, Optional ByVal ShowCategoryName As Object = False, Optional ByVal ShowValue As Object = True, Optional ByVal ShowPercentage As Object = False, Optional ByVal ShowBubbleSize As Object = False, Optional ByVal Separator As Object = False)

    ''' <summary>
    ''' Returns a single IAxis, not a collection; called with no arguments it gives the primary
    ''' category axis.
    ''' </summary>
    Function Axes(Optional ByVal Type As xlAxisType = xlAxisType.xlCategory, Optional ByVal AxisGroup As xlAxisGroup = xlAxisGroup.xlPrimary) As IAxis

    Function ChartGroups() As IChartGroups
    Sub [Select]()
    Function SeriesCollection(Optional ByVal index As Object = Nothing) As ISeriesCollection


    Sub SetElement(ByVal Element As MsoChartElementType)

    Sub SetSourceData(ByVal Source As IRange, Optional ByVal PlotBy As xlRowCol = xlRowCol.xlColumns)
End Interface
