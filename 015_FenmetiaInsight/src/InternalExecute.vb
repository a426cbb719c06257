' Entry points Excel calls for functions registered at run time, addressed by number or by name.
' They run the function through Execute.ExecuteFunction with the arguments converted to the
' add-in's collection. A result that is a key/observable pair becomes an Excel-DNA observable
' through RxExcel.Observe, and any other result is returned unchanged.
Imports ExcelDna.Integration
Imports System.Reactive.Linq

Namespace Fenmetia.Insight
Public Class InternalExecute
    <ExcelFunction(ExplicitRegistration:=True)>
    Public Shared Function Execute(functionNo As Integer, ParamArray userValues As Object()) As Object

        ' Any error argument other than #NULL! becomes the result without executing, so a #DIV/0!
        ' input shows #DIV/0!. The by-name overload makes no such check.
        Dim ret = userValues.FirstOrDefault(Function(v) (TypeOf v Is ExcelError AndAlso Not ExcelError.ExcelErrorNull.Equals(v)))

        If ret Is Nothing Then
            Dim execResult = Fenmetia.Insight.Execute.ExecuteFunction(functionNo, Configuration.ExcelProviders.ThreadSafeApplication.CreateArgumentCollection(userValues))

            Return Insight.InternalExecute.WrapObservable(functionNo.ToString, execResult)
        Else
            Return ret
        End If

    End Function

    <ExcelFunction(ExplicitRegistration:=True)>
    Public Shared Function Execute(functionName As String, ParamArray userValues() As Object) As Object

        Dim execResult = Fenmetia.Insight.Execute.ExecuteFunction(functionName, Configuration.ExcelProviders.ThreadSafeApplication.CreateArgumentCollection(userValues))

        Return Insight.InternalExecute.WrapObservable(functionName, execResult)

    End Function

    Private Shared Function WrapObservable(key As String, executeResult As Object) As Object

        If TypeOf executeResult Is KeyValuePair(Of String, IObservable(Of Object)) Then
            With CType(executeResult, KeyValuePair(Of String, IObservable(Of Object)))
                Return RxExcel.Observe(key, .Key, Function() .Value.ObserveOnDispatcher())
            End With
        Else
            Return executeResult
        End If
    End Function
End Class
End Namespace
