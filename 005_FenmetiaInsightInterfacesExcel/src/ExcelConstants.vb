''' <summary>
''' Error codes a cell error value carries, as Excel gives them to CVErr.
''' </summary>
Public Enum ExcelConstants
    xlErrDiv0 = 2007
    xlErrNA = 2042
    xlErrNull = 2000
    xlErrValue = 2015
End Enum
