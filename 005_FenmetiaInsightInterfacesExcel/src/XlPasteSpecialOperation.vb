''' <summary>
''' The operation PasteSpecial does with the cells it pastes on.
''' </summary>
Public Enum XlPasteSpecialOperation
    xlPasteSpecialOperationNone = -4142
    xlPasteSpecialOperationAdd = 2
    xlPasteSpecialOperationSubtract = 3
    xlPasteSpecialOperationMultiply = 4
    xlPasteSpecialOperationDivide = 5
End Enum
