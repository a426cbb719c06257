' Collects trace output as SmartViewEvent items in a bounded concurrent collection that a view can
' bind to. Each Write or WriteLine call wraps its message in an event and passes it to AddEvent.
' When the bound is reached, AddEvent first removes duplicates through TidyEvents and then drops
' one item. After that it raises PropertyChanged for Events.
Imports System.Collections.Concurrent
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class EventsViewModel
    Inherits TraceListener
    Implements IEventsViewModel

    ''' <summary>
    ''' The capacity comes from MaxEventsToLog. Add blocks once the collection is full, so AddEvent
    ''' keeps the count below this bound.
    ''' </summary>
    Private _eventCollection As BlockingCollection(Of SmartViewEvent) = New BlockingCollection(Of SmartViewEvent)(New ConcurrentBag(Of SmartViewEvent), AppSettingshelpers.MaxEventsToLog)

    Public Sub TidyEvents() Implements IEventsViewModel.TidyEvents
        Dim changed As Boolean = False
        ' Compares each item with its neighbour in the order the collection enumerates. The loop
        ' stops at index 1 so that i - 1 stays valid, and an empty or single-item collection skips
        ' it entirely.
        For i As Integer = _eventCollection.Count - 1 To 1 Step -1
            Dim first As SmartViewEvent = _eventCollection.ElementAtOrDefault(i)
            Dim second As SmartViewEvent = _eventCollection.ElementAtOrDefault(i - 1)
            If first.Message = second.Message Then
                ' Two events with equal messages are duplicates when neither is an exception, or
                ' when both are exceptions with identical stack traces.
                If (first.IsException = False And second.IsException = False) OrElse (first.IsException = True And second.IsException = True AndAlso first.Exception.StackTrace = second.Exception.StackTrace) Then
                    RemoveEvent(first)
                    changed = True
                End If
            End If
        Next
        ' Repeats whole passes until one removes nothing. For A, A, B, the first pass drops one A
        ' and the second pass finds no match.
        If changed = True Then
            TidyEvents()
        End If
    End Sub

    ''' <summary>
    ''' Drains every item with TryTake and keeps all of them except the first one that Equals the
    ''' argument. It then adds the kept items back in the reverse of the order they were taken.
    ''' </summary>
    Private Sub RemoveEvent(item As SmartViewEvent)
        Dim kept As New System.Collections.Generic.List(Of SmartViewEvent)
        Dim taken As SmartViewEvent = Nothing
        Dim removed As Boolean = False
        While _eventCollection.TryTake(taken)
            If Not removed AndAlso taken.Equals(item) Then
                removed = True
            Else
                kept.Add(taken)
            End If
        End While
        For k As Integer = kept.Count - 1 To 0 Step -1
            _eventCollection.Add(kept(k))
        Next
    End Sub

    Public Overrides Sub Write(message As String)
        ' With no category given, the event is filed under "Verbose". AddEvent has already raised
        ' the same notification, so subscribers get it twice for each trace write.
        AddEvent(New SmartViewEvent(message, "Verbose"))
        OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Events"))
    End Sub

    Public Overrides Sub WriteLine(message As String)
        AddEvent(New SmartViewEvent(message, "Verbose"))
        OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Events"))
    End Sub

    Public Overrides Sub Write(message As String, category As String)
        AddEvent(New SmartViewEvent(message, category))
        OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Events"))
    End Sub

    Public Overrides Sub WriteLine(message As String, category As String)
        AddEvent(New SmartViewEvent(message, category))
        OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Events"))
    End Sub

    Public Sub AddEvent(e As SmartViewEvent) Implements IEventsViewModel.AddEvent
        _eventCollection.Add(e)
        ' At the bound, duplicates are tidied first. If that frees nothing, TryTake removes one
        ' item, whichever the bag yields, so the next Add does not block.
        If _eventCollection.Count >= _eventCollection.BoundedCapacity Then
            TidyEvents()
        End If
        If _eventCollection.Count >= _eventCollection.BoundedCapacity Then
            _eventCollection.TryTake(_eventCollection.First)
        End If
        OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Events"))
    End Sub

    ''' <summary>
    ''' Returning True tells the tracing system it may call this listener without taking its own
    ''' lock.
    ''' </summary>
    Public Overrides ReadOnly Property IsThreadSafe As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Events As IEnumerable(Of SmartViewEvent) Implements IEventsViewModel.Events
        Get
            Return _eventCollection
        End Get
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements IEventsViewModel.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class

End Namespace
