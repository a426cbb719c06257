''' <summary>
''' Whether Find matches the whole cell or a part.
''' </summary>
Public Enum XlLookAt
    xlWhole = 1
    xlPart = 2
End Enum
