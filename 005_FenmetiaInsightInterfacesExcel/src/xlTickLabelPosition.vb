''' <summary>
''' Where tick labels stand.
''' </summary>
Public Enum xlTickLabelPosition
    xlTickLabelPositionHigh = -4127
    xlTickLabelPositionLow = -4134
    xlTickLabelPositionNextToAxis = 4
    xlTickLabelPositionNone = -4142
End Enum
