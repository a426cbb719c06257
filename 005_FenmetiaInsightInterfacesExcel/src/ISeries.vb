Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel.Enumerations

''' <summary>
''' Provides declaration of a series as part of a chart.
''' </summary>
Public Interface ISeries
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Applies the appropriate data labels to the series.
    ''' </summary>
    Sub ApplyDataLabels(Optional ByVal Type As XlDataLabelsType = XlDataLabelsType.xlDataLabelsShowValue, Optional ByVal LegendKey As Object = False, Optional ByVal AutoText As Object = False, Optional ByVal HasLeaderLines As Object = False, Optional ByVal ShowSeriesName As Object = False, Optional ByVal ShowCategoryName As Object = False, Optional ByVal ShowValue As Object = True, Optional ByVal ShowPercentage As Object = False, Optional ByVal ShowBubbleSize As Object = False, Optional ByVal Separator As Object = Nothing)

    ''' <summary>
    ''' Deletes the series.
    ''' </summary>
    Sub Delete()

    ''' <summary>
    ''' Adds error bars to a series.
    ''' </summary>
    Sub ErrorBar(ByVal Direction As XlErrorBarDirection, ByVal Include As XlErrorBarInclude, ByVal Type As XlErrorBarType, Optional ByVal Amount As Object = Nothing, Optional ByVal MinusValues As Object = Nothing)

#End Region


#Region "Properties"

    ''' <summary>
    ''' Gets or sets a value to indicate whether (and how) a chart series is plotted on the primary or secondary value axis.
    ''' </summary>
    Property AxisGroup As XlAxisGroup

    ''' <summary>
    ''' Gets the Border object, which represents the border of the series object.
    ''' </summary>
    ReadOnly Property Border As IBorder

    ''' <summary>
    ''' Gets or sets the chart type for the series.
    ''' </summary>
    Property ChartType As XlChartType

    ''' <summary>
    ''' Gets the DataLabels object, which represent the series data labels. You must access the data labels through a Series object or a Point object.
    ''' </summary>
    ReadOnly Property DataLabels As IDataLabels

    ''' <summary>
    ''' Gets the entire table of error bars on this series.
    ''' </summary>
    ReadOnly Property ErrorBars As IErrorBars

    ''' <summary>
    ''' Gets a value that represents formatting properties for the series.
    ''' </summary>
    ReadOnly Property Format As IChartFormat

    ''' <summary>
    ''' Gets or sets a value that determines whether error bars are displayed.
    ''' </summary>
    Property HasErrorBars As Boolean

    ''' <summary>
    ''' Gets the Points object, which represents the collection of points in the series object.
    ''' </summary>
    ReadOnly Property Points As IPoints


    ''' <summary>
    ''' Gets or set the foreground color of the markers using an Excel color index.
    ''' </summary>
    Property MarkerForegroundColorIndex As Integer

    ''' <summary>
    ''' Gets or set the background color of the markers using an Excel color index.
    ''' </summary>
    Property MarkerBackgroundColorIndex As Integer

    ''' <summary>
    ''' Gets or sets the marker size in points.
    ''' </summary>
    Property MarkerSize As Integer

    ''' <summary>
    ''' Gets or sets the marker style for the specified series.
    ''' </summary>
    Property MarkerStyle As XlMarkerStyle

    ''' <summary>
    ''' Gets or sets the name of the series.
    ''' </summary>
    Property Name As String

    ''' <summary>
    ''' Gets or sets a value that specifies the plotting order of the specified series.
    ''' </summary>
    Property PlotOrder As Integer

    ''' <summary>
    ''' Gets or sets the values used to plot the series.
    ''' </summary>
    Property Values As Object

    ''' <summary>
    ''' Gets or sets the X values used for this series.
    ''' </summary>
    Property XValues As Object

    ''' <summary>
    ''' Gets the interior object, which represents the interior of the series object.
    ''' </summary>
    ReadOnly Property Interior As IInterior

#End Region

End Interface
