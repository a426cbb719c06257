' Adds view state to one sheet's budget settings: change notification, a SelectionChange event
' that OnSelectionChanged raises, and read-only flags for the UI to bind to.
Imports System.ComponentModel

Public Interface IBudgetUploadSheetSettingsViewModel
    Inherits IBudgetUploadSheetSettings, INotifyPropertyChanged

    Event SelectionChange(sender As Object, e As SelectionChangeEventArgs)
    Sub OnSelectionChanged(e As SelectionChangeEventArgs)
    ReadOnly Property IsOneWorld As Boolean
    ReadOnly Property IsMultiSelect As Boolean
    Readonly Property DetailList As IEnumerable(Of String)
    Property IsAccountName As Boolean
    ReadOnly Property SubsidiaryRequired As Boolean
    ReadOnly Property IsEmpty As Boolean
End Interface
