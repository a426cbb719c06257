''' <summary>
''' Where inserted cells take their format from.
''' </summary>
Public Enum XlInsertFormatOrigin
    xlFormatFromLeftOrAbove = 0
    xlFormatFromRightOrBelow = 1
End Enum
