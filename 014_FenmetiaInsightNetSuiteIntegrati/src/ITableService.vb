''' <summary>
''' Service provider contract that lists table and pivot table names, plus the column names of a
''' named table of either kind.
''' </summary>
Public Interface ITableService
    Inherits IServiceProvider

    Function GetPivotTableColumns(tableName As String) As IEnumerable(Of String)

    Function GetPivotTables() As IEnumerable(Of String)

    Function GetTableColumns(tableName As String) As IEnumerable(Of String)

    Function GetTables() As IEnumerable(Of String)

End Interface
