Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Threading

Namespace Fenmetia.Insight
Public Module Dispatcher_InvokeAndWait

    ''' <summary>
    ''' Runs func on the dispatcher's thread and waits for its result, as Dispatcher.Invoke does.
    ''' It goes through BeginInvoke(priority, method), which every WindowsBase build has (Mono's
    ''' has no working Invoke), and waits here for the work to run; an exception it throws is
    ''' thrown again to the caller. On the dispatcher's own thread func runs at once.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function InvokeAndWait(Of T)(dispatcher As Dispatcher, func As Func(Of T)) As T
        If dispatcher.CheckAccess() Then Return func()
        Dim result As T
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                             Try
                                                                                 result = func()
                                                                             Catch ex As Exception
                                                                                 failure = ex
                                                                             Finally
                                                                                 done.Set()
                                                                             End Try
                                                                         End Sub))
            done.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InvokeAndWait(dispatcher As Dispatcher, action As Action)
        InvokeAndWait(dispatcher, Function()
                                      action()
                                      Return True
                                  End Function)
    End Sub

End Module
End Namespace
