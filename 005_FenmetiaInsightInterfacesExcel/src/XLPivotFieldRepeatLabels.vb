''' <summary>
''' For PivotTable (Tabular View/Repeat All Item Labels ribbon Layout tab)
''' </summary>
Public Enum XLPivotFieldRepeatLabels
    ''' <summary>
    ''' not repeat the labels of outer row fields
    ''' </summary>
    xlDoNotRepeatLabels = 1
    ''' <summary>
    ''' repeat all item labels of outer row fields
    ''' </summary>
    xlRepeatLabels = 2
End Enum
