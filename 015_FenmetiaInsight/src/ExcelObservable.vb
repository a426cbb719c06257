' Adapts an Rx IObservable(Of T) to Excel-DNA's IExcelObservable by forwarding each value, error
' and completion to the Excel observer. Disposing the returned Rx subscription detaches that
' observer.
Imports ExcelDna.Integration

Namespace Fenmetia.Insight
Public Class ExcelObservable(Of T)
    Implements IExcelObservable

    Private ReadOnly _observable As IObservable(Of T)
    Public Sub New(observable As IObservable(Of T))
        _observable = observable
    End Sub

    Public Function Subscribe(observer As IExcelObserver) As IDisposable Implements IExcelObservable.Subscribe
        Return _observable.Subscribe(Sub(value As T) observer.OnNext(value),
                                     Sub(ex As Exception) observer.OnError(ex),
                                     Sub() observer.OnCompleted())
    End Function
End Class
End Namespace
