' Progress view bound to a progress view model; it raises Complete or Cancel events.
Namespace Fenmetia.Insight
Public Interface IProgressView
    Inherits IDataView(Of IProgressViewModel)

    Event Complete(ByVal sender As Object, ByVal e As EventArgs)
    Event Cancel(ByVal sender As Object, ByVal e As EventArgs)
End Interface
End Namespace
