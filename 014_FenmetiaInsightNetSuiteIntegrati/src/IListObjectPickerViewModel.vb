''' <summary>
''' View model contract holding a sheet's ListObjectViewModel tables, one selected table, and a
''' column list with a selected column.
''' </summary>
Friend Interface IListObjectPickerViewModel
    Inherits IBaseViewModel

    Property ColumnCollection As IList(Of String)

    Property SelectedColumn As String

    Property SelectedTable As ListObjectViewModel

    ReadOnly Property SheetName As String

    Property TableCollection As IList(Of ListObjectViewModel)

End Interface
