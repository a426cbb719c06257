Imports ExcelDna.Integration
Imports System.Reactive.Threading.Tasks
Imports System.Reactive.Linq
Imports System.Threading.Tasks

Namespace Fenmetia.Insight
''' <summary>
''' Bridges Rx sources to Excel-DNA's streaming worksheet functions.
''' </summary>
Public Module RxExcel
    ' Exposes an IObservable as the IExcelObservable that Excel-DNA requires
    Public Function ToExcelObservable(Of T)(ByVal observable As IObservable(Of T)) As IExcelObservable
        Return New ExcelObservable(Of T)(observable)
    End Function

    ' Convenience method, intended to be used to return when the Excel UDF will return a simple observable
    ' uSource function where the result is independent of the inputs.
    Public Function Observe(Of T)(ByVal callerFunctionName As String, ByVal callerParameters As Object, ByVal observableSource As Func(Of IObservable(Of T))) As Object
        ' Excel-DNA keys each stream by function name plus parameters. Cells with the same pair
        ' share one subscription, and the factory runs only when no matching stream exists.
        Return ExcelAsyncUtil.Observe(callerFunctionName, callerParameters, Function() ToExcelObservable(observableSource()))
    End Function

    ''' <summary>
    ''' Passes the name and parameters back so the source can build the observable from them.
    ''' </summary>
    Public Function Observe(Of T)(ByVal callerFunctionName As String, ByVal callerParameters As Object, ByVal observableSource As Func(Of String, Object, IObservable(Of T))) As Object
        Return ExcelAsyncUtil.Observe(callerFunctionName, callerParameters, Function() ToExcelObservable(observableSource(callerFunctionName, callerParameters)))
    End Function

    ' Convenience methods, intended to be usesd to return when the Excel UDF will simply first-run the task on the Excel task-
    ' pool so that we do not take a worker thread for the compute, then converts to an Observable
    Public Function Observe(Of T)(ByVal callerFunctionName As String, ByVal callerParameters As Object, ByVal taskSource As Func(Of Task(Of T))) As Object
        ' The task is started inside the factory, not here. A recalculation with the same key
        ' therefore reuses the running stream instead of starting the task again.
        Return Observe(callerFunctionName, callerParameters, Function() taskSource().ToObservable())
    End Function

    ''' <summary>
    ''' The same deferred start, with the key passed back to the task source.
    ''' </summary>
    Public Function Observe(Of T)(ByVal callerFunctionName As String, ByVal callerParameters As Object, ByVal taskSource As Func(Of String, Object, Task(Of T))) As Object
        Return Observe(callerFunctionName, callerParameters, Function() taskSource(callerFunctionName, callerParameters).ToObservable())
    End Function
End Module
End Namespace
