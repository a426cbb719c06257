Imports Fenmetia.Insight.Interfaces.Excel.Text

''' <summary>
''' Provides declaration of a chart point.
''' </summary>
Public Interface IPoint
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Applies the appropriate data labels to a point or to the points in a series or to a chart group.
    ''' </summary>
    Sub ApplyDataLabels(Optional ByVal Type As XlDataLabelsType = XlDataLabelsType.xlDataLabelsShowValue, Optional ByVal LegendKey As Object = False, Optional ByVal AutoText As Object = False, Optional ByVal HasLeaderLines As Object = False, Optional ByVal ShowSeriesName As Object = False, Optional ByVal ShowCategoryName As Object = False, Optional ByVal ShowValue As Object = True, Optional ByVal ShowPercentage As Object = False, Optional ByVal ShowBubbleSize As Object = False, Optional ByVal Separator As Object = Nothing)


#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the DataLabel object of the point.
    ''' </summary>
    ReadOnly Property DataLabel As IDataLabel

    ''' <summary>
    ''' Gets or sets the distance, in points, from the top edge of the point to the top of the chart.
    ''' </summary>
    Property Top As Double

    ''' <summary>
    ''' Gets or sets the distance, in points, from the external left edge of the chart to the left edge of the point.
    ''' </summary>
    Property Left As Double

    ''' <summary>
    ''' Gets the width of the point, in points.
    ''' </summary>
    ReadOnly Property Width As Double

#End Region

End Interface
