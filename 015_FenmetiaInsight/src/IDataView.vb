' Generic view contract: initialise with a view model, refresh, and handle closing.
Namespace Fenmetia.Insight
Public Interface IDataView(Of T)
    Overloads Sub InitialiseView(viewModel As T)
    Overloads Sub RefreshView()
    Overloads Sub ClosingView()
End Interface
End Namespace
