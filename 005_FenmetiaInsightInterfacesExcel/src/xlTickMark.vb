''' <summary>
''' Where tick marks stand.
''' </summary>
Public Enum xlTickMark
    xlTickMarkNone = -4142
    xlTickMarkInside = 2
    xlTickMarkOutside = 3
    xlTickMarkCross = 4
End Enum
