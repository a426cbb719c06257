''' <summary>
''' View contract for editing a sheet's mappings, bound to an ISheetMappingViewModel through both
''' IDataView and its own ViewModel property, that reports user actions as events. Adding a mapping
''' carries AddSheetMappingEventArgs, while removal, lookup and selection changes carry
''' SheetMappingEventArgs. Address changes and highlighting share AddressEventArgs, name checks use
''' SheetMappingRenameEventArgs, and closing uses CloseEventArgs. ValidateMappings carries plain
''' EventArgs, so no mapping data travels with it.
''' </summary>
Public Interface ISheetMappingView
    Inherits IDataView(Of ISheetMappingViewModel)

    Event AddMapping As AddMappingEventHandler

    Event ChangeAddress As ChangeAddressEventHandler

    Event Close As CloseEventHandler

    Event HighlightAddress As HighlightAddressEventHandler

    Event RemoveMapping As RemoveMappingEventHandler

    Event ValidateMappings As ValidateMappingsEventHandler

    Event ValidateMappingName As ValidateMappingNameEventHandler

    Event SelectedMappingChanged As SelectedMappingChangedEventHandler

    Event Lookup As LookupEventHandler

    ReadOnly Property ViewModel As ISheetMappingViewModel

    Delegate Sub AddMappingEventHandler(sender As Object, e As AddSheetMappingEventArgs)

    Delegate Sub ChangeAddressEventHandler(sender As Object, e As AddressEventArgs)

    Delegate Sub CloseEventHandler(sender As Object, e As CloseEventArgs)

    Delegate Sub HighlightAddressEventHandler(sender As Object, e As AddressEventArgs)

    Delegate Sub LookupEventHandler(sender As Object, e As SheetMappingEventArgs)

    Delegate Sub RemoveMappingEventHandler(sender As Object, e As SheetMappingEventArgs)

    Delegate Sub SelectedMappingChangedEventHandler(sender As Object, e As SheetMappingEventArgs)

    Delegate Sub ValidateMappingNameEventHandler(sender As Object, e As SheetMappingRenameEventArgs)

    Delegate Sub ValidateMappingsEventHandler(sender As Object, e As EventArgs)

End Interface
