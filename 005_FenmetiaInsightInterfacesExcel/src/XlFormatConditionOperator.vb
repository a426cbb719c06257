''' <summary>
''' The operator of a format condition or validation. xlIsBetween is xlBetween.
''' </summary>
Public Enum XlFormatConditionOperator
    xlBetween = 1
    xlIsBetween = 1
    xlNotBetween = 2
    xlEqual = 3
    xlNotEqual = 4
    xlGreater = 5
    xlLess = 6
    xlGreaterEqual = 7
    xlLessEqual = 8
End Enum
