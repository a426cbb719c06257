Option Explicit On
Option Strict On

Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Private constructor: used only through shared members.
''' </summary>
Public Class Execute

    Private Sub New()
    End Sub

#Region " LastRunFunction "

    ''' <summary>
    ''' Gets or sets the last function and arguments executed.
    ''' </summary>
    Public Shared Property LastRunFunction As KeyValuePair(Of String, IEnumerable(Of IArgument))

#End Region

#Region "ExecuteFunction"

#Region "ExecuteFunction"

    ''' <summary>
    ''' Lookups by number or by name both go through the overload that resolves the connection.
    ''' </summary>
    Public Shared Function ExecuteFunction(functionNo As Integer, arguments As IEnumerable(Of IArgument)) As Object
        Return ExecuteFunction(FunctionManager.GetFunction(functionNo), arguments)
    End Function

    Public Shared Function ExecuteFunction(functionName As String, ByVal arguments As IEnumerable(Of IArgument)) As Object
        Return ExecuteFunction(FunctionManager.GetFunction(functionName), arguments)
    End Function

    ''' <summary>
    ''' Executes a function and returns the required cell value.
    ''' </summary>
    Public Shared Function ExecuteFunction(fun As [Function], arguments As IEnumerable(Of IArgument)) As Object
        ' Starts as the error value, so a cancelled request, or a failure while in the function
        ' wizard, still returns the error value.
        Dim result As Object = ExcelProviders.Application.Error.Value
        If Not Globals.DataEngine.IsCancellationRequested Then
            Dim con = ConnectionManager.GetConnection(fun, arguments)
            If con Is Nothing Then
                ' Distinguishes a connection number that resolves to no connection from arguments
                ' that yield no connection number at all.
                Dim connectionNo = ConnectionManager.GetConnectionNo(fun, arguments)
                If connectionNo.HasValue Then
                    HandleException("ExecuteFunction", fun.Name, String.Format("Connection number {0} does not exist", connectionNo), result)
                Else
                    HandleException("ExecuteFunction", fun.Name, "Connection is invalid", result)
                End If
            Else
                Return ExecuteFunction(fun, arguments, con)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Executes a function and returns the required cell value.
    ''' </summary>
    Public Shared Function ExecuteFunction(fun As [Function], arguments As IEnumerable(Of IArgument), con As Connection) As Object

        'save the last run function
        LastRunFunction = New KeyValuePair(Of String, IEnumerable(Of IArgument))(fun.Name, arguments)

        ' Stays Nothing if an error is handled while in the function wizard, since HandleException
        ' leaves it untouched there.
        Dim result As Object = Nothing
        Dim request As ExecuteFunctionRequest = Nothing
        Try

            If fun Is Nothing Then Throw New ArgumentNullException("fun")
            If con Is Nothing Then Throw New ArgumentNullException("con")

            'get the value out of the database
            If Not fun.IsValid OrElse Globals.DataEngine.IsCancellationRequested Then
                'error also if request is cancelled
                result = ExcelProviders.Application.Error.Value
            Else

                'create the request object
                request = New ExecuteFunctionRequest(fun, arguments, con)

                ' The task is not awaited; the branches below decide whether to block on it. The
                ' sentinel branch is reached only for a non-dynamic-array function whose task is
                ' still running while in the function wizard and not automating; in every other
                ' non-dynamic-array case task.Result blocks until the call ends.
                Dim task = Globals.DataEngine.ExecuteFunctionAsync(request)

                ' A faulted task also reports IsCompleted, so this test must stay ahead of the
                ' IsCompleted branch.
                If task.IsFaulted Then

                    HandleException("ExecuteFunction", fun.Name, task.Exception, result)

                ElseIf task.IsCompleted OrElse (fun.ExecutionMode <> FunctionExecutionMode.DynamicArray AndAlso (AutomationTracker.IsAutomating OrElse Not ExcelProviders.ThreadSafeApplication.IsInFunctionWizard())) Then

                    'we've either succeeded, or we are in single mode vba calling the method directly
                    'either way we must return directly the result of the function
                    'because the hiddenarray function will not be running
                    result = task.Result

                ElseIf fun.ExecutionMode = FunctionExecutionMode.DynamicArray Then

                    'Gets an observable sequence of cell value changes.
                    'convert the databasecall into an observable (hot, runs only once)
                    'and return it to UDF to handle in a thread safe manner
                    Dim observable = task.ToObservable()

                    'convert into a pending update which will cause the hidden array
                    'function to subscribe to the observable, handle the updates and
                    'write into the HiddenDataArray on the sheet
                    result = New KeyValuePair(Of String, IObservable(Of Object))(request.ResultCacheKey, observable)

                Else

                    'return a sentinnel value
                    result = UserValuesManager.NoValue(fun)

                End If

            End If

        Catch ex As Exception
            ' A task.Result that faults arrives here as an AggregateException, which
            ' HandleException unwraps.
            HandleException("ExecuteFunction", fun.Name, ex, result)
        End Try

        Return result

    End Function

    Private Shared Sub HandleException(methodName As String, functionName As String, ex As Exception, ByRef result As Object)
        ' After flattening nested aggregates, only the first inner exception's message is
        ' reported.
        If TypeOf (ex) Is AggregateException Then
            ex = DirectCast(ex, AggregateException).Flatten.InnerException
        End If
        HandleException(methodName, functionName, ex.Message, result)
    End Sub

    Private Shared Sub HandleException(methodName As String, functionName As String, message As String, ByRef result As Object)
        ' Outside the function wizard the error is traced as "[threadId - ERROR] - method() -
        ' function - message" and result becomes the error value; inside it result is left as
        ' passed in.
        If Not ExcelProviders.ThreadSafeApplication.IsInFunctionWizard() Then
            'if we're running in single execution mode (eg by calling the function directly from vba), then we don't want to return the error
            'in a result, as this screws up the wizard and the user will get the last good value confused with the result of that function call
            Trace.WriteLine("[" & Threading.Thread.CurrentThread.ManagedThreadId & " - ERROR] - " & methodName & "() - " & functionName & " - " & message, "Error")
            result = ExcelProviders.Application.Error.Value
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
