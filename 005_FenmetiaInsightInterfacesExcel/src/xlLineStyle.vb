''' <summary>
''' The line style of a border.
''' </summary>
Public Enum xlLineStyle
    xlLineStyleNone = -4142
    xlDash = -4115
    xlDot = -4118
    xlDouble = -4119
    xlContinuous = 1
    xlDashDot = 4
    xlDashDotDot = 5
End Enum
