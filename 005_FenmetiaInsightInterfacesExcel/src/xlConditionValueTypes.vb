''' <summary>
''' Condition value kinds are coded 0 through 7 in declaration order; 0, the default of an unset
''' variable, means xlConditionValueNumber.
''' </summary>
Public Enum xlConditionValueTypes
    xlConditionValueNumber = 0
    xlConditionValueLowestValue = 1
    xlConditionValueHighestValue = 2
    xlConditionValuePercent = 3
    xlConditionValueFormula = 4
    xlConditionValuePercentile = 5
    xlConditionValueAutomaticMin = 6
    xlConditionValueAutomaticMax = 7
End Enum
