''' <summary>
''' Layout For PivotTable (Analysis ribbon, Layout gallery)
''' </summary>
Public Enum XLLayoutForm
    ''' <summary>
    ''' Tabular form
    ''' </summary>
    xlTabular = 0
    ''' <summary>
    ''' Outline forms
    ''' </summary>
    xlOutline = 1
End Enum
