' Retries Excel calls that fail with either of two particular COM error codes, and polls boolean
' checks until they hold. WaitFor runs through Polly in two stages: an engine check retried each
' second with no limit, then an Excel check retried each second up to a timeout count. Invoke
' retries synchronously, and RetryUntilSuccessOrTimeout polls on the calling thread.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports Polly
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class ThreadUtil

#Region "Constants"

    ''' <summary>
    ''' Only a builder is kept because the retry count depends on each call's timeout; it handles
    ''' the two COM codes and a False result.
    ''' </summary>
    Private Shared ReadOnly WaitForExcelPolicyBuilder As PolicyBuilder(Of Boolean) = Policy.Handle(Of COMException)(Function(ex As COMException) (ex.ErrorCode = -2147417846 OrElse ex.ErrorCode = -2146777998)) _
        .OrResult(Of Boolean)(False)

    ''' <summary>
    ''' Retries forever, once per second, while the check returns False; an exception from the check
    ''' is not handled and ends the wait.
    ''' </summary>
    Private Shared ReadOnly WaitForEnginePolicy As Polly.Retry.AsyncRetryPolicy(Of Boolean) = Policy.HandleResult(Of Boolean)(False).WaitAndRetryForeverAsync(Function(retryCount) TimeSpan.FromMilliseconds(1000))

#End Region

#Region " Fields "

    ''' <summary>
    ''' Nothing in this class signals the event, so each WaitOne simply blocks for its full
    ''' one-second timeout.
    ''' </summary>
    Private Shared ReadOnly LockEvent As New AutoResetEvent(False)

#End Region

#Region "Methods"

#Region " WaitFor - wait until a condition is true "

    Public Shared Function WaitFor(engineCheck As Func(Of Boolean), excelCheck As Func(Of Boolean)) As Task(Of Boolean)
        Return WaitFor(engineCheck, excelCheck, 60)
    End Function

    Public Shared Function WaitFor(engineCheck As Func(Of Boolean), excelCheck As Func(Of Boolean), timeout As Integer) As Task(Of Boolean)
        ' Each check is wrapped in Task.Run, so it executes on a thread-pool thread rather than
        ' the caller's.
        Return WaitFor(Function() Task.Run(engineCheck), Function() Task.Run(excelCheck), timeout)
    End Function

    Public Shared Function WaitFor(excelCheck As Func(Of Boolean)) As Task(Of Boolean)
        Return WaitFor(Function() Task.Run(excelCheck))
    End Function

    Private Shared Function WaitFor(excelCheck As Func(Of Task(Of Boolean))) As Task(Of Boolean)
        Return WaitFor(Function() Task.FromResult(True), excelCheck, 60)
    End Function

    Private Shared Async Function WaitFor(engineCheck As Func(Of Task(Of Boolean)), excelCheck As Func(Of Task(Of Boolean)), timeout As Integer) As Task(Of Boolean)
        Dim result As Boolean = Await WaitForEnginePolicy.ExecuteAsync(engineCheck)
        If result Then
            ' Polly retries up to timeout times after the first try, so 60 allows 61 calls; if the
            ' last call is still False, that False is returned, and a COM error that still occurs
            ' is rethrown.
            result = Await WaitForExcelPolicyBuilder.WaitAndRetryAsync(timeout, Function(retryCount) TimeSpan.FromMilliseconds(1000)).ExecuteAsync(excelCheck)
        End If
        Return result
    End Function

#End Region

#Region " Invoke - call an excel function synchronously (probably don't need this, made redundant by pattern for creating workbook) "

    Public Shared Sub Invoke(action As Action)
        Invoke(action, 60, False)
    End Sub

    Public Shared Sub Invoke(action As Action, retries As Integer, alwaysRetry As Boolean)
        Dim result As Boolean = False
        Dim count As Integer = retries
        Do
            Try
                action.Invoke()
                result = True
            Catch ex As COMException When alwaysRetry OrElse ex.ErrorCode = -2147417846 OrElse ex.ErrorCode = -2146777998
                retries -= 1
                If retries = 0 Then
                    Throw New TimeoutException("Application call timeout after " & count, ex)
                Else
                    LockEvent.WaitOne(1000)
                    result = False
                End If
            End Try
        Loop Until result OrElse retries = 0
    End Sub

    Public Shared Function Invoke(Of T)(func As Func(Of T)) As T
        Return Invoke(func, 60)
    End Function

    Public Shared Function Invoke(Of T)(func As Func(Of T), retries As Integer) As T
        Dim result As Boolean = False
        Dim value As T
        Dim count As Integer = retries
        Do
            Try
                value = func.Invoke()
                result = True
            Catch ex As COMException When ex.ErrorCode = -2147417846 OrElse ex.ErrorCode = -2146777998
                retries -= 1
                If retries = 0 Then
                    Throw New TimeoutException("Application call timeout after " & count, ex)
                Else
                    LockEvent.WaitOne(1000)
                    result = False
                End If
            End Try
        Loop Until result OrElse retries = 0
        Return value
    End Function

#End Region

#Region " RetryUntilSuccessOrTimeout -wait for a condition, then timeout "

    ''' <summary>
    ''' Repeatedly calls a function until a condition is satisfied, or a timeout is exceeded.
    ''' </summary>
    ''' <param name="task">The event to be completed.</param>
    ''' <param name="timeSpan">The length of the timeout.</param>
    ''' <returns>If the completion was successful.</returns>
    Public Shared Function RetryUntilSuccessOrTimeout(ByVal task As Func(Of Boolean), ByVal timeSpan As TimeSpan) As Boolean
        Dim totalTime As Integer = 0
        Dim result As Boolean = False
        ' Elapsed time is counted in 1000 ms steps rather than measured, and each call follows a
        ' sleep; a 3.5 s timespan allows four calls, and a zero timespan allows none and returns
        ' False.
        While Not result AndAlso totalTime < timeSpan.TotalMilliseconds
            'wait a bit and try again
            Thread.Sleep(1000)
            'keep the message loop running while we're waiting
            Windows.Forms.Application.DoEvents()
            'start the thread running and wait
            result = task.Invoke()
            totalTime += 1000
        End While
        Return result
    End Function

#End Region

#End Region

End Class
End Namespace
