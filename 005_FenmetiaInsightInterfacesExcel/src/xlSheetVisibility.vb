''' <summary>
''' Whether a sheet is shown.
''' </summary>
Public Enum xlSheetVisibility
    xlSheetVisible = -1
    xlSheetHidden = 0
    xlSheetVeryHidden = 2
End Enum
