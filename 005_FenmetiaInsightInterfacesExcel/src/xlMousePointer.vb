''' <summary>
''' The mouse pointer the application shows.
''' </summary>
Public Enum xlMousePointer
    xlDefault = -4143
    xlNorthwestArrow = 1
    xlWait = 2
    xlIBeam = 3
End Enum
