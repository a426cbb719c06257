''' <summary>
''' The end style of error bars.
''' </summary>
Public Enum xlEndStyleCap
    xlCap = 1
    xlNoCap = 2
End Enum
