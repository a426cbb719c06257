''' <summary>
''' The calculation a pivot data field shows.
''' </summary>
Public Enum xlPivotFieldCalculation
    xlNoAdditionalCalculation = -4143
    xlDifferenceFrom = 2
    xlPercentOf = 3
    xlPercentDifferenceFrom = 4
    xlRunningTotal = 5
    xlPercentOfRow = 6
    xlPercentOfColumn = 7
    xlPercentOfTotal = 8
    xlIndex = 9
End Enum
