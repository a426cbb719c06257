''' <summary>
''' The kind of cells SpecialCells returns.
''' </summary>
Public Enum XlCellType
    xlCellTypeFormulas = -4123
    xlCellTypeConstants = 2
    xlCellTypeBlanks = 4
    xlCellTypeLastCell = 11
    xlCellTypeVisible = 12
End Enum
