''' <summary>
''' The interior pattern of a range.
''' </summary>
Public Enum xlPattern
    xlPatternAutomatic = -4105
    xlPatternNone = -4142
    xlPatternSolid = 1
End Enum
