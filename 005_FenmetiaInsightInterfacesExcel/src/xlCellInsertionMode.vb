''' <summary>
''' Has insertion modes; an unset variable holds 0, meaning xlOverwriteCells rather than an insert.
''' </summary>
Public Enum xlCellInsertionMode
    xlInsertDeleteCells = 1
    xlInsertEntireRows = 2
    xlOverwriteCells = 0
End Enum
