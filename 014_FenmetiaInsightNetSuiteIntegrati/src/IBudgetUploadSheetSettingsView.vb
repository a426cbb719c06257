' Declares the sheet-settings view bound to IBudgetUploadSheetSettingsViewModel. It raises
' address-carrying events when an address is changed, highlighted or edited, plus Clear, Close and
' SaveAndClose for its controller.
Imports Fenmetia.Insight.Interfaces

Public Interface IBudgetUploadSheetSettingsView
    Inherits Fenmetia.Insight.IDataView(Of IBudgetUploadSheetSettingsViewModel)

    Event AddressChanged(ByVal sender As Object, ByVal e As AddressEventArgs)

    Event Clear(ByVal sender As Object, ByVal e As EventArgs)
    Event HighlightAddress(ByVal sender As Object, ByVal e As AddressEventArgs)
    Event ChangeAddress(ByVal sender As Object, ByVal e As AddressEventArgs)

    Event Close(ByVal sender As Object, ByVal e As EventArgs)
    Event SaveAndClose(ByVal sender As Object, ByVal e As EventArgs)

End Interface
