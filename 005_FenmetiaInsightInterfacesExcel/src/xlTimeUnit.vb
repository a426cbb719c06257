''' <summary>
''' The base unit of a date axis.
''' </summary>
Public Enum xlTimeUnit
    xlDays = 0
    xlMonths = 1
    xlYears = 2
End Enum
