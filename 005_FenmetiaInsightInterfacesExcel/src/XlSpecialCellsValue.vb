''' <summary>
''' The kind of constant or formula values SpecialCells selects; they add up (23 is all).
''' </summary>
Public Enum XlSpecialCellsValue
    xlNumbers = 1
    xlTextValues = 2
    xlLogical = 4
    xlErrors = 16
End Enum
