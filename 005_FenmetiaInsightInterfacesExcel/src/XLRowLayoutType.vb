''' <summary>
''' For PivotTable (Report Layout)
''' </summary>
Public Enum XLRowLayoutType
    ''' <summary>
    ''' Compact Form
    ''' </summary>
    xlCompactRow = 0
    ''' <summary>
    ''' Tabular Form
    ''' </summary>
    xlTabularRow = 1
    ''' <summary>
    ''' Outline Form
    ''' </summary>
    xlOutlineRow = 2
End Enum
