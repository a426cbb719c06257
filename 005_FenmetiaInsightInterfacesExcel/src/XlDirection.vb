''' <summary>
''' The direction End moves in.
''' </summary>
Public Enum XlDirection
    xlDown = -4121
    xlToLeft = -4159
    xlToRight = -4161
    xlUp = -4162
End Enum
