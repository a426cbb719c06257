''' <summary>
''' Absolute or relative references.
''' </summary>
Public Enum xlReferenceType
    xlAbsolute = 1
    xlAbsRowRelColumn = 2
    xlRelRowAbsColumn = 3
    xlRelative = 4
End Enum
