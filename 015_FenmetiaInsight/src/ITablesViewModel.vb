' Bindable source of database tables and model names, each keyed by connection number, together
' with the list of those numbers.
Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Interface ITablesViewModel
    Inherits INotifyPropertyChanged

    ReadOnly Property ConnectionNumbers As IList(Of Integer)
    Function GetTables(connectionNo As Integer) As IList(Of DBTable)
    Function GetModelName(connectionNo As Integer) As String

End Interface
End Namespace
