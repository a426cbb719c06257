''' <summary>
''' The orientation of tick labels.
''' </summary>
Public Enum xlTickLabelOrientation
    xlTickLabelOrientationAutomatic = -4105
    xlTickLabelOrientationDownward = -4170
    xlTickLabelOrientationHorizontal = -4128
    xlTickLabelOrientationUpward = -4171
    xlTickLabelOrientationVertical = -4166
End Enum
