''' <summary>
''' An unset field means xlSortNormal, so text is treated as text unless set otherwise.
''' </summary>
Public Enum XlSortDataOption
    ''' <summary>
    ''' Treat text as text when sorting.
    ''' </summary>
    xlSortNormal = 0
    ''' <summary>
    ''' Treat text as numeric data when sorting.
    ''' </summary>
    xlSortTextAsNumbers = 1
End Enum
