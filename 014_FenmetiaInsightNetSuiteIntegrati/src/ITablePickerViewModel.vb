''' <summary>
''' Extends the rename view model with a list of table names and a read-only selected name.
''' </summary>
Public Interface ITablePickerViewModel
    Inherits IRenameViewModel

    ReadOnly Property SelectedTable As String

    ReadOnly Property TableCollection As IList(Of String)

End Interface
