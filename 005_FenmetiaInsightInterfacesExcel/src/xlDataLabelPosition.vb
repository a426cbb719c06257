''' <summary>
''' Where a data label stands.
''' </summary>
Public Enum xlDataLabelPosition
    xlLabelPositionAbove = 0
    xlLabelPositionBelow = 1
End Enum
