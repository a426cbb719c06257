''' <summary>
''' Copy is 1 and cut is 2; an unset variable's 0 matches neither.
''' </summary>
Public Enum xlCutCopyMode
    xlCopy = 1
    xlCut = 2
End Enum
