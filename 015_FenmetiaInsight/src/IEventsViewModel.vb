' Bindable list of logged events, with methods to add an event and tidy duplicates.
Imports System.ComponentModel

Namespace Fenmetia.Insight
Public Interface IEventsViewModel
    Inherits INotifyPropertyChanged

    ReadOnly Property Events As IEnumerable(Of SmartViewEvent)
    Sub AddEvent(e As SmartViewEvent)
    Sub TidyEvents()
End Interface
End Namespace
