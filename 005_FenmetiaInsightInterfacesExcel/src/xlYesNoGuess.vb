''' <summary>
''' Whether a range has a header row.
''' </summary>
Public Enum xlYesNoGuess
    xlGuess = 0
    xlYes = 1
    xlNo = 2
End Enum
