''' <summary>
''' The summary function of a data field. xlUnknown, 1000, means none is set.
''' </summary>
Public Enum XlConsolidationFunction
    xlAverage = -4106
    xlCount = -4112
    xlMax = -4136
    xlMin = -4139
    xlSum = -4157
    xlUnknown = 1000
End Enum
