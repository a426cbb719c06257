' Diagnostics view contract with methods to initialise it and update its UI.
Imports Fenmetia.Insight.Configuration
Imports SpreadsheetGear
Imports Fenmetia.Insight.Connect

Namespace Fenmetia.Insight
Public Interface IDiagnosticsExplorer
    Sub UpdateUI()
    Sub InitialiseView()
End Interface
End Namespace
