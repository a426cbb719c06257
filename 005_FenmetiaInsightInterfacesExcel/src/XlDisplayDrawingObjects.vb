''' <summary>
''' How shapes are shown.
''' </summary>
Public Enum XlDisplayDrawingObjects
    xlDisplayShapes = -4104
    xlPlaceholders = 2
    xlHide = 3
End Enum
