''' <summary>
''' The access mode of SaveAs.
''' </summary>
Public Enum XlSaveAsAccessMode
    xlNoChange = 1
    xlShared = 2
    xlExclusive = 3
End Enum
