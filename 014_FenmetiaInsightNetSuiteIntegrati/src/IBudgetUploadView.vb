' Declares the upload view bound to IBudgetUploadViewModel, raising Upload and Close and exposing
' its view model.
Option Explicit On

Public Interface IBudgetUploadView
    Inherits IDataView(Of IBudgetUploadViewModel)

    Event Upload(ByVal sender As Object, ByVal e As EventArgs)
    Event Close(ByVal sender As Object, ByVal e As EventArgs)

    ReadOnly Property ViewModel As IBudgetUploadViewModel

End Interface
