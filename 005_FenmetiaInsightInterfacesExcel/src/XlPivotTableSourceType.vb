''' <summary>
''' Values are sent as numbers, so the negative xlPivotTable value must stay as written. No
''' member is 0, so an unset field matches none.
''' </summary>
Public Enum XlPivotTableSourceType
    ''' <summary>
    ''' The range for a consolidation pivot table
    ''' </summary>
    xlConsolidation = 3
    ''' <summary>
    ''' The pivot table's source is a list
    ''' </summary>
    xlDatabase = 1
    ''' <summary>
    ''' The pivot table uses an external data source.
    ''' </summary>
    xlExternal = 2
    ''' <summary>
    ''' The source PivotTable report
    ''' </summary>
    xlPivotTable = -4148
    ''' <summary>
    ''' The pivot table uses multiple worksheets
    ''' </summary>
    xlScenario = 4
End Enum
