''' <summary>
''' A value (or an error) that notifies its observers when it changes, and that can be computed
''' from another reactive value.
''' </summary>
Public Interface IReactiveValue(Of T)
    Inherits IObservable(Of T), ComponentModel.INotifyPropertyChanged

    Property Value As T
    Property EffectiveFrom As Date?
    Property [Error] As Exception
    ReadOnly Property WaitHandle As Threading.EventWaitHandle

    Sub SetSource(Of TSource)(source As IReactiveValue(Of TSource), calculationAction As Func(Of TSource, T, T))
End Interface
