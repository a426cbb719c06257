' Bindable zero-suppression settings: a suppression range, an excluded range, trigger ranges and
' two flags. They can be loaded from the worksheet and persisted back to it.
Imports System.ComponentModel
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Interface ISuppressionViewModel
    Inherits INotifyPropertyChanged

    Property SuppressionRange As IRange
    Property ExcludeRange As IRange
    Property TriggerRanges As ICollection(Of IRange)
    Property SuppressionOnRefresh As Boolean
    Property SuppressionOnTriggers As Boolean

    Sub PersistToWorksheet()
    Sub LoadFromWorksheet()
End Interface
End Namespace
