''' <summary>
''' Where a chart legend stands.
''' </summary>
Public Enum xlLegendPosition
    xlLegendPositionBottom = -4107
    xlLegendPositionLeft = -4131
    xlLegendPositionRight = -4152
    xlLegendPositionTop = -4160
    xlLegendPositionCorner = 2
End Enum
