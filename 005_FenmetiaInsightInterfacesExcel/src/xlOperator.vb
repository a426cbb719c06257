''' <summary>
''' The operator of a validation.
''' </summary>
Public Enum xlOperator
    xlBetween = 1
    xlNotBetween = 2
    xlEqual = 3
    xlNotEqual = 4
    xlGreater = 5
    xlLess = 6
    xlGreaterEqual = 7
    xlLessEqual = 8
End Enum
