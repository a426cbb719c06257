' View over tables data that signals either build-and-close or cancel.
Namespace Fenmetia.Insight
Public Interface IBuildModelView
    Inherits IDataView(Of ITablesViewModel)
    Event BuildAndClose(ByVal sender As Object, ByVal e As BuildModelEventArgs)
    Event Cancel(ByVal sender As Object, ByVal e As EventArgs)
End Interface
End Namespace
