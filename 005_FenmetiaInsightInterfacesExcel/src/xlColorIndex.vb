''' <summary>
''' Holds only two negative codes, -4105 and -4142; an unset variable's 0 matches neither.
''' </summary>
Public Enum xlColorIndex
    xlColorIndexAutomatic = -4105
    xlColorIndexNone = -4142
End Enum
