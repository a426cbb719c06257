''' <summary>
''' Field placement codes run 0 to 4; the default 0 means xlHidden.
''' </summary>
Public Enum XlPivotFieldOrientation
    xlHidden = 0
    xlRowField = 1
    xlColumnField = 2
    xlPageField = 3
    xlDataField = 4
End Enum
