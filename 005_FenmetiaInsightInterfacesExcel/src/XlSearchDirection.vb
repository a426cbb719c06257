''' <summary>
''' Next is 1 and Previous is 2. An unset field, 0, matches neither.
''' </summary>
Public Enum XlSearchDirection
    ''' <summary>
    ''' Find the next match.
    ''' </summary>
    xlNext = 1
    ''' <summary>
    ''' Find the previous match.
    ''' </summary>
    xlPrevious = 2
End Enum
