''' <summary>
''' Table picker view contract bound to TablePickerViewModel that raises events when the selected
''' table changes and when the view closes.
''' </summary>
Public Interface ITablePickerView
    Inherits IDataView(Of TablePickerViewModel)

    Event SelectedTableChanged As SelectedTableChangedEventHandler

    Event Close As CloseEventHandler

    Delegate Sub CloseEventHandler(sender As Object, e As CloseEventArgs)

    Delegate Sub SelectedTableChangedEventHandler(sender As Object, e As TableChangedEventArgs)

End Interface
