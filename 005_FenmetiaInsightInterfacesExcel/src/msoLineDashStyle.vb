''' <summary>
''' Styles use 1 to 8, and Mixed stands apart at -2. No member is 0, so an unset field of this
''' type matches none. Members are listed by name, not value.
''' </summary>
Public Enum msoLineDashStyle
    ''' <summary>
    ''' Line consists of dashes only.
    ''' </summary>
    msoLineDash = 4
    ''' <summary>
    ''' Line consists of alternating dashes and dots.
    ''' </summary>
    msoLineDashDot = 5
    ''' <summary>
    ''' Line consists of a repeating dash-dot-dot sequence.
    ''' </summary>
    msoLineDashDotDot = 6
    ''' <summary>
    ''' Mixed line dash styles.
    ''' </summary>
    msoLineDashStyleMixed = -2
    ''' <summary>
    ''' Line consists of long dashes.
    ''' </summary>
    msoLineLongDash = 7
    ''' <summary>
    ''' Line consists of long dashes and dots.
    ''' </summary>
    msoLineLongDashDot = 8
    ''' <summary>
    ''' Line consists of a dotted pattern.
    ''' </summary>
    msoLineRoundDot = 3
    ''' <summary>
    ''' Line is solid.
    ''' </summary>
    msoLineSolid = 1
    ''' <summary>
    ''' Line consists of square dots.
    ''' </summary>
    msoLineSquareDot = 2
End Enum
