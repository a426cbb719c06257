''' <summary>
''' How cells shift when a range is deleted.
''' </summary>
Public Enum XlDeleteShiftDirection
    xlShiftToLeft = -4159
    xlShiftUp = -4162
End Enum
