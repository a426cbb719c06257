''' <summary>
''' Whether values are in rows or columns.
''' </summary>
Public Enum xlRowCol
    xlRows = 1
    xlColumns = 2
End Enum
