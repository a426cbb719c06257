''' <summary>
''' The kind of fill AutoFill makes.
''' </summary>
Public Enum XlAutoFillType
    xlFillDefault = 0
    xlFillCopy = 1
    xlFillSeries = 2
End Enum
