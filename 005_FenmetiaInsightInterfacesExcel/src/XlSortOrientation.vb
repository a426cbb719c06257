''' <summary>
''' Whether Sort sorts rows or columns. NotSet, 0, leaves it out.
''' </summary>
Public Enum XlSortOrientation
    NotSet = 0
    xlSortColumns = 1
    xlSortRows = 2
End Enum
