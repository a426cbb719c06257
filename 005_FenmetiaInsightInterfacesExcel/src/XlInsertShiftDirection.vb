''' <summary>
''' How cells shift when a range is inserted.
''' </summary>
Public Enum XlInsertShiftDirection
    xlShiftDown = -4121
    xlShiftToRight = -4161
End Enum
