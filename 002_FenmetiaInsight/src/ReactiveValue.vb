Imports System.Collections.Concurrent
Imports System.Reactive.Linq
Imports System.Threading.Thread
''' <summary>
''' Holds one value with its effective date and error, and pushes changes to observers. Each setter
''' stores a changed field under _observableLock and then raises PropertyChanged. Subscribe turns
''' those events into OnNext and OnError calls through a lazily built Rx observable. SetSource
''' chains values by subscribing to another reactive value and recomputing this one from each source
''' value, storing any calculation failure as Error. Every Value assignment signals the
''' ManualResetEvent, so waiters learn that a result, possibly Nothing, has been delivered.
''' </summary>
Public Class ReactiveValue(Of T)
    Implements IReactiveValue(Of T)
    ''' <summary>
    ''' Starts unsignalled. Every Value assignment sets it, and only outside callers reset it.
    ''' </summary>
    Private _waitHandle As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Lock for callers that must check and update this value as one step, as
    ''' ReactiveCache.TrySetInitialValue does.
    ''' </summary>
    Private _syncRoot As New Object()
    Private _observableLock As New Object()

    ''' <summary>
    ''' Creates a new instance of the ReactiveValue class
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the ReactiveValue class
    ''' </summary>
    Public Sub New(value As T, effectiveFrom As Date?)
        ' Fields are assigned directly, so no event is raised and the wait handle stays
        ' unsignalled.
        _value = value
        _effectiveFrom = effectiveFrom
    End Sub

    Private _value As T
    Public Property Value As T Implements IReactiveValue(Of T).Value
        Get
            Return _value
        End Get
        Set(value As T)
            ' An equal value raises no event, but the handle below is still set.
            If Not Object.Equals(_value, value) Then
                SyncLock _observableLock
                    _value = value
                End SyncLock
                OnPropertyChanged("Value")
            End If
            ' Assigning the same value again still releases waiters.
            WaitHandle.Set()
        End Set
    End Property

    Private _effectiveFrom As Date?
    Public Property EffectiveFrom As Date? Implements IReactiveValue(Of T).EffectiveFrom
        Get
            Return _effectiveFrom
        End Get
        Set(value As Date?)
            ' Object.Equals compares the boxed nullable dates, so setting Nothing over a date
            ' counts as a change.
            If Not Object.Equals(_effectiveFrom, value) Then
                SyncLock _observableLock
                    _effectiveFrom = value
                End SyncLock
                OnPropertyChanged("EffectiveFrom")
            End If
        End Set
    End Property

    Private _error As Exception
    Public Property [Error] As Exception Implements IReactiveValue(Of T).Error
        Get
            Return _error
        End Get
        Set(value As Exception)
            If Not Object.Equals(_error, value) Then
                SyncLock _observableLock
                    _error = value
                End SyncLock
                OnPropertyChanged("Error")
            End If
        End Set
    End Property

    Public ReadOnly Property WaitHandle As Threading.EventWaitHandle Implements IReactiveValue(Of T).WaitHandle
        Get
            Return _waitHandle
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object
        Get
            Return _syncRoot
        End Get
    End Property


    Private _observableEventPattern As IObservable(Of Reactive.EventPattern(Of ComponentModel.PropertyChangedEventArgs))
    Private ReadOnly Property ObservableEventPattern As IObservable(Of Reactive.EventPattern(Of ComponentModel.PropertyChangedEventArgs))
        Get
            If _observableEventPattern Is Nothing Then
                ' Built once and cached, so all subscribers share it until ClearObservable drops
                ' it.
                _observableEventPattern = Reactive.Linq.Observable.FromEventPattern(Of ComponentModel.PropertyChangedEventArgs)(Me, "PropertyChanged").SubscribeOn(Reactive.Concurrency.CurrentThreadScheduler.Instance)
            End If
            Return _observableEventPattern
        End Get
    End Property

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub OnPropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Private Function Subscribe(observer As System.IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
        SyncLock _observableLock
            ' The current value and then the error are replayed before live changes. Holding
            ' _observableLock keeps setters from storing a new field value during the replay.
            ' Nothing values are never delivered.
            If (Me.Value IsNot Nothing) Then observer.OnNext(Me.Value)
            If Me.Error IsNot Nothing Then observer.OnError(Me.Error)
            Return ObservableEventPattern.Subscribe(Sub(item)
                                                        ' Only Value and Error changes reach observers.
                                                        ' EffectiveFrom changes are ignored.
                                                        Select Case item.EventArgs.PropertyName
                                                            Case "Value"
                                                                If Me.Value IsNot Nothing Then observer.OnNext(Me.Value)
                                                            Case "Error"
                                                                If Me.Error IsNot Nothing Then observer.OnError(Me.Error)
                                                        End Select
                                                    End Sub)
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears the existing observable pattern so a new instance will be used
    ''' </summary>
    Public Sub ClearObservable()
        ' Subscriptions already made keep their handlers on PropertyChanged. Only later Subscribe
        ' calls build a new observable.
        _observableEventPattern = Nothing
    End Sub

    Private _sourceSubscription As IDisposable
    Public Sub SetSource(Of TSource)(source As IReactiveValue(Of TSource), calculationAction As Func(Of TSource, T, T)) Implements IReactiveValue(Of T).SetSource
        'This method subscribes to the source and sets Value to the calculation
        If _sourceSubscription IsNot Nothing Then
            _sourceSubscription.Dispose()
            _sourceSubscription = Nothing
        End If
        Dim onNext = Sub(sourceValue As TSource)
                         ' Nothing from the source is ignored and leaves the current value
                         ' untouched.
                         If sourceValue IsNot Nothing Then
                             Try
                                 ' The calculation also receives this item's current value.
                                 ' Example: with (s, cur) => cur + s, a start of 0 and source
                                 ' values 2 then 3 give 2 then 5.
                                 Me.Value = calculationAction(sourceValue, Me.Value)
                             Catch ex As Exception
                                 ' Error is set before Value is cleared, so observers get OnError
                                 ' and no OnNext for the Nothing.
                                 Me.Error = ex
                                 Me.Value = Nothing
                                 Trace.WriteLine("[" & CurrentThread.ManagedThreadId & " - ERROR]:CalculationAction() - " & ex.Message, "Error")
                             End Try
                         End If
                     End Sub
        Dim onError = Sub(sourceError As Exception)
                          If sourceError IsNot Nothing Then
                              Me.Error = sourceError
                              Me.Value = Nothing
                          End If
                      End Sub
        'Subscribe hands over the source's current value or error first, then each change.
        _sourceSubscription = source.Subscribe(onNext, onError)

    End Sub


End Class
