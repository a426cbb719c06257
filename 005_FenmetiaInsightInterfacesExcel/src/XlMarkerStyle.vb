''' <summary>
''' The marker style of a series.
''' </summary>
Public Enum XlMarkerStyle
    xlMarkerStyleAutomatic = -4105
    xlMarkerStyleNone = -4142
End Enum
