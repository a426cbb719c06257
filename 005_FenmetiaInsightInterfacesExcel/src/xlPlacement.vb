''' <summary>
''' How a shape is attached to the cells under it.
''' </summary>
Public Enum xlPlacement
    xlMoveAndSize = 1
    xlMove = 2
    xlFreeFloating = 3
End Enum
