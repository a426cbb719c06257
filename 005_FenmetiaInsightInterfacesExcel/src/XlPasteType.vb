''' <summary>
''' What PasteSpecial pastes.
''' </summary>
Public Enum XlPasteType
    xlPasteAll = -4104
    xlPasteFormats = -4122
    xlPasteFormulas = -4123
    xlPasteValues = -4163
    xlPasteValuesAndNumberFormats = 12
End Enum
