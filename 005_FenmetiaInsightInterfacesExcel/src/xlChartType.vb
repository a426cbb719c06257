''' <summary>
''' The type of a chart.
''' </summary>
Public Enum xlChartType
    xlXYScatter = -4169
    xlAreaStacked = 76
End Enum
