''' <summary>
''' The axis values error bars run along.
''' </summary>
Public Enum XlErrorBarDirection
    xlX = -4168
    xlY = 1
End Enum
