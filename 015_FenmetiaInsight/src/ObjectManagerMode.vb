Namespace Fenmetia.Insight
    ''' <summary>
    ''' What the object manager shows: the workbook's lists and tables, or its visualisations.
    ''' </summary>
    Public Enum ObjectManagerMode
        ListsAndTables
        Visualisations
    End Enum

    ''' <summary>
    ''' The direction QueryDataGridView.MoveCurrentItem moves the current row.
    ''' </summary>
    Friend Enum QueryDataGridViewDirection
        Up
        Down
    End Enum
End Namespace
