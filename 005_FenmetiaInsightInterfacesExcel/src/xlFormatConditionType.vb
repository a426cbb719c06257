''' <summary>
''' Whether a format condition tests the cell value or an expression.
''' </summary>
Public Enum xlFormatConditionType
    xlCellValue = 1
    xlExpression = 2
End Enum
